Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Threading

Imports Azure

Imports Microsoft.Win32.SafeHandles

Imports ZendaTec
Imports RalveTec
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports ElvaVo.MELRADEXEnums
Imports ElvaVo.WinAPIs
Imports SPIStdBaseWLib.SPIBaseW

Partial Friend Class FileIOItem
    Implements IDisposable

#Region "IDisposable Support"
    ''' <summary>
    ''' Called by NewJob_Request when parent is being disposed.
    ''' </summary>
    ''' <param name="disposing"></param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim PrevTrace As Integer

        'only called once by this object
        If Not disposedValue AndAlso disposing Then
            ' BufferedLinesMax is changed only for the length of this Dispose; the Finally
            ' block puts the caller's value back.
            Dim RestoreBufferedLinesMax = cSPI.cMELRADEXLog.BufferedLinesMax
            Try
                ' Avoid numerous review messages.
                cSPI.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

                ' The trace is entered inside the Try so the Finally block always exits it.
                PrevTrace = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

                ' Take the lock so the removal and the counter update happen together with
                ' those in DisposeFileIOClass and the Release methods. When one of them has
                ' already removed this item, the key is absent and the count is not
                ' decremented twice.
                SyncLock s_FileIOClassesLock
                    If s_FileIOClasses.ContainsKey(FileIOGuid) Then
                        ' This might not be necessary, just being SAFE.
                        s_FileIOClasses.Remove(FileIOGuid)
                        JobState.NumActiveFileIOClasses -= 1
                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg($"Total FileIOClasses.Count={s_FileIOClasses.Count:n0}, " &
                                                   $"Job.NumActiveFileIOClasses={JobState.NumActiveFileIOClasses:n0}")
                        End If
                    End If
                End SyncLock

                Dim CopyStats As New ZendaTec.CopyStats
                ' CloseFile runs before the handle and stream fields below are released.
                CloseFile(CopyStats)

                If m_FileHandle IsNot Nothing Then
                    m_FileHandle.Dispose()
                    m_FileHandle = Nothing
                End If
                If m_DestLock IsNot Nothing Then
                    m_DestLock.Dispose()
                    m_DestLock = Nothing
                End If

                If m_FileStream IsNot Nothing Then
                    m_FileStream.Dispose()
                    m_FileStream = Nothing
                End If

                If m_clsHash IsNot Nothing Then
                    m_clsHash.Dispose()
                    m_clsHash = Nothing
                End If

                If m_MELRADEXDelta IsNot Nothing Then
                    m_MELRADEXDelta.Dispose()
                    m_MELRADEXDelta = Nothing
                End If

                If m_FtpClass IsNot Nothing Then
                    ' The FTP connection is handed back through ReleaseFTPConnection rather
                    ' than disposed here.
                    MELRADEXFtp.ReleaseFTPConnection(m_FtpClass)
                    m_FtpClass = Nothing
                End If

                If m_CompressClass IsNot Nothing Then
                    m_CompressClass.Dispose()
                    m_CompressClass = Nothing
                End If

                If m_DecompressedBuffer IsNot Nothing Then
                    ' The decompression buffer goes back to BufferManager; dropping the
                    ' reference alone would not return it.
                    BufferManager.ReleaseBuffer(m_DecompressedBuffer.Buffer)
                    m_DecompressedBuffer = Nothing
                End If

                If m_AmazonS3Services IsNot Nothing Then
                    m_AmazonS3Services.Dispose()
                    m_AmazonS3Services = Nothing
                End If

                'teardown any shared objects.
                m_SecurityStream = New Byte() {}
                m_DestinationPathInfo = Nothing
                m_FilePathInfo = Nothing
                m_FileRequest2 = Nothing
                m_DeltaPath = Nothing
                m_LastException = Nothing
                m_RestoreSecurityDescriptor = Nothing
                m_Volume = Nothing

                ' After this JobState is Nothing, which ToString handles.
                _JobState = Nothing

            Catch ex As Exception
                ' Any exception is attached and swallowed, so Dispose never throws.
                SPI_AssertErrAttach(ex)
            Finally
                cSPI.MELRADEXExit(PrevTrace)
                cSPI.cMELRADEXLog.BufferedLinesMax = RestoreBufferedLinesMax
            End Try
        End If

        'done
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Clean up managed and unmanaged resources that can be garbage collected.
    ''' </summary>
    ''' <remarks>VB.NET compiler wants to new belt and suspenders GC.SuppressFinalize call to be public.</remarks>
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer work remains after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Local Structures, Variables and Public Functions"
    Public ReadOnly Property JobState As JobStateItem
    Public Property CurThreadPoolItem As ThreadPoolItem


    ''' <summary>Use this constructor if and only if you are NOT dealing with Cloud services.</summary>
    ''' <param name="JobState">Caller's JobStateItem.</param>
    ''' <param name="OriginFileTaskId">Required to allow CancelJob to 
    ''' dispose all classes when a cancel is detected.</param>
    ''' <param name="DataBlockSize">Use zero (0) to use default, else size of large input buffers</param>
    Protected Sub New(JobState As JobStateItem,
                      OriginFileTaskId As Guid,
                      DataBlockSize As Integer)

        ' ModuleName is built from FileIOGuid, so every log line of this item carries its
        ' guid.
        ModuleName = $"FileIOItem[{FileIOGuid.ToString}]"
        _JobState = JobState
        _OriginFileTaskId = OriginFileTaskId
        m_DataBlockSize = DataBlockSize
    End Sub

    ''' <summary>
    ''' To support NewJob_Request we have to be able to 
    ''' set the ModuleName of the class, even though
    ''' the environment should always be SourceFIleIO
    ''' </summary>
    ''' <param name="FileIOGuid">If Nothing, then environment has a
    ''' FileIOItem before this call.</param>
    ''' <returns>FileIOItem if FileIOItem has been created.</returns>
    Friend Shared Function GetFileIOClass(FileIOGuid As Guid,
                                          Optional ThreadPoolItem As ThreadPoolItem = Nothing) As FileIOItem

        Dim FileIOClass As FileIOItem = Nothing

        SyncLock s_FileIOClassesLock
            ' An unknown guid returns Nothing and changes nothing.
            If s_FileIOClasses.TryGetValue(FileIOGuid, FileIOClass) Then
                With FileIOClass
                    ' The thread pool item is replaced even when the argument is left at its
                    ' default of Nothing.
                    .CurThreadPoolItem = ThreadPoolItem

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"GetFileIOClass returning FileIOItem.FileIOGuid={ .FileIOGuid}, " &
                                                $"IsDisposed={ .IsDisposed}, " &
                                                $"FileHandle { If(.FileHandle Is Nothing,
                                                                    " is nothing",
                                                                    $"IsClosed={ .FileHandle.IsClosed}, " &
                                                                    $"IsInvalid={ .FileHandle.IsInvalid}") }")
                    End If
                End With
            End If

        End SyncLock

        Return FileIOClass
    End Function

    Friend Shared Function CreateFileIOItem(JobState As JobStateItem,
                                            OriginFileTaskId As Guid,
                                            DataBlockSize As Integer,
                                            Optional ThreadPoolItem As ThreadPoolItem = Nothing) As FileIOItem

        ' The item is constructed outside the lock; only the registration and the counter
        ' update are done under it.
        Dim FileIOClass As New FileIOItem(JobState, OriginFileTaskId, DataBlockSize)

        SyncLock s_FileIOClassesLock
            With FileIOClass
                .TraceLogId = cSPI.LogTaskId
                .CurThreadPoolItem = ThreadPoolItem
                s_FileIOClasses.Add(.FileIOGuid, FileIOClass)
                JobState.NumActiveFileIOClasses += 1

                ' At 500 live items the item is still registered and returned. The job is
                ' stopped by setting CancelException, not by throwing here, and every later
                ' creation replaces that exception.
                If JobState.NumActiveFileIOClasses >= 500 Then
                    'This is to prevent run away bugs i.e. a new one is being created for every new file. Job is toast
                    cSPI.cMELRADEXLog.LogStart(True)
                    JobState.CancelException = New MELRADEXException(cSPI, Nothing, ,
                                                                $"Excessive FileIOItem classes. Job.NumActiveFileIOClasses={JobState.NumActiveFileIOClasses:n0}. " &
                                                                "Job cancel is being forced. ",
                                                                EventSeverity.sevFatalServiceError, EventCategory.MELRADEXService)
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"CreateFileIOItem created FileIOGuid={ .FileIOGuid}, total FileIOClasses.Count={ s_FileIOClasses.Count:n0}" & Environment.NewLine &
                                           $"OriginFileTaskId={OriginFileTaskId.ToString}, Job.NumActiveFileIOClasses={JobState.NumActiveFileIOClasses:n0}")
                End If
            End With
        End SyncLock

        Return FileIOClass
    End Function

    ''' <summary>
    ''' Dispose of specific FileIOClass for this TaskId.
    ''' </summary>
    ''' <param name="FileIOClass">If Nothing, then nothing to free all FileIOClasses for this task.
    ''' FileIOClass pointer is set to Nothing when done.</param>
    Friend Shared Sub DisposeFileIOClass(ByRef FileIOClass As FileIOItem)

        ' With does not touch the object, so a Nothing argument falls through harmlessly.
        With FileIOClass
            If FileIOClass IsNot Nothing Then
                ' Dispose removes the item from s_FileIOClasses and decrements the job count
                ' itself, so this overload does not touch the collection.
                .Dispose()
                FileIOClass = Nothing
            End If
        End With
    End Sub

    ''' <summary>
    ''' Dispose of specific FileIOClass for this TaskId.
    ''' </summary>
    ''' <param name="FileIOGuid">Guid to dispose. Set to Guid.Empty if successfully disposed, left as is otherwise.</param>
    Friend Shared Sub DisposeFileIOClass(ByRef FileIOGuid As Guid)

        Dim FileIOClass As FileIOItem = Nothing

        SyncLock s_FileIOClassesLock
            ' A guid that is not registered, Guid.Empty included, is treated as already
            ' disposed and cleared.
            If Not s_FileIOClasses.TryGetValue(FileIOGuid, FileIOClass) Then
                'already disposed
                FileIOGuid = Guid.Empty
                Exit Sub
            End If

            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"DisposeFileIOClass FileIOGuid={FileIOGuid.ToString}, " &
                                       $"Remaining FileIOItems={s_FileIOClasses.Count:n0}")
            End If

            ' The item is removed and the count decremented under the lock, and Dispose is
            ' called after the lock is released. Dispose then finds the key gone and does not
            ' decrement again.
            s_FileIOClasses.Remove(FileIOGuid)
            FileIOClass.JobState.NumActiveFileIOClasses -= 1
        End SyncLock

        FileIOClass.Dispose()
        FileIOClass = Nothing
        FileIOGuid = Guid.Empty
    End Sub

    ''' <summary>
    ''' Places a stake in the heart of an unclosed FileIOItem.
    ''' It loops through the FileIOClasses Collection (behind)
    ''' a close SyncLock.
    ''' </summary>
    ''' <param name="JobState">JobStateItem we want to clean up.</param>
    Friend Shared Sub ReleaseFileIOForJob(JobState As JobStateItem)

        Dim PrevTrace As Integer

        Try
            PrevTrace = cSPI.MELRADEXEnter("FileIOItem.ReleaseFileIOForJob")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"ReleaseFileIOForJob releasing FileIOClasses for " &
                                       $"JobDisplayId={JobState.JobDisplayId}, JobId={JobState.JobId.ToString}")
            End If

            'continually loop until return condition
            Do
                Dim FileIOClass As FileIOItem = Nothing
                SyncLock s_FileIOClassesLock
                    'find the first FileIOItem for this JobState
                    For Each FileIOItemClass In s_FileIOClasses.Values
                        ' JobState is compared by reference, so only items created with this
                        ' very JobStateItem instance match.
                        If FileIOItemClass.JobState Is JobState Then
                            FileIOClass = FileIOItemClass
                            Exit For
                        End If
                    Next

                    'If nothing found then get outta here
                    If FileIOClass Is Nothing Then
                        Exit Do
                    End If

                    'remove the item
                    s_FileIOClasses.Remove(FileIOClass.FileIOGuid)
                    FileIOClass.JobState.NumActiveFileIOClasses -= 1
                End SyncLock

                'dispose it and go back for more
                FileIOClass.Dispose()
                FileIOClass = Nothing
            Loop

        Catch ex As Exception
            ' An exception stops the loop, so items still registered for the job stay in the
            ' collection.
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(PrevTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes every FileIOItem that was created for the given file task.
    ''' It loops through the FileIOClasses Collection behind the SyncLock.
    ''' </summary>
    ''' <param name="OriginFileTaskId">File task whose FileIOItems we want to clean up.</param>
    Friend Shared Sub ReleaseFileIOForFileTaskId(OriginFileTaskId As Guid)

        Dim PrevTrace As Integer

        Try
            PrevTrace = cSPI.MELRADEXEnter("FileIOItem.ReleaseFileIOForFileTaskId")
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"ReleaseFileIOForFileTaskId releasing FileIOClasses for OriginFileTaskId={OriginFileTaskId.ToString}")
            End If

            'continually loop until return condition
            Do
                Dim FileIOClass As FileIOItem = Nothing
                SyncLock s_FileIOClassesLock
                    'find the first FileIOItem for this file task
                    For Each FileIOItemClass In s_FileIOClasses.Values
                        ' Matching is by guid value. Items from several jobs can match, and
                        ' each one decrements its own JobState count.
                        If FileIOItemClass.OriginFileTaskId = OriginFileTaskId Then
                            FileIOClass = FileIOItemClass
                            Exit For
                        End If
                    Next

                    'If nothing found then get outta here
                    If FileIOClass Is Nothing Then
                        Exit Do
                    End If

                    'remove the item
                    s_FileIOClasses.Remove(FileIOClass.FileIOGuid)
                    FileIOClass.JobState.NumActiveFileIOClasses -= 1
                End SyncLock

                'dispose it and go back for more
                FileIOClass.Dispose()
                FileIOClass = Nothing
            Loop

        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.MELRADEXExit(PrevTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Gets a list of all the FileIOClasses in use.
    ''' </summary>
    Friend Shared Function TraceClassList() As String

        Dim retString As New Text.StringBuilder(4096)

        ' ToString runs for every item while the lock is held, so it must not take
        ' s_FileIOClassesLock on another thread.
        SyncLock s_FileIOClassesLock
            retString.AppendFormat("FileIOClasses {0:n0} items:", s_FileIOClasses.Count)
            For Each FileIOClass In s_FileIOClasses.Values
                retString.AppendLine()
                retString.Append(FileIOClass.ToString)
            Next
        End SyncLock

        Return retString.ToString
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(2048)

        If m_FilePathInfo IsNot Nothing Then
            sb.AppendFormat("FileIOItem FullPath={0}", m_FilePathInfo.FullPath)
        Else
            sb.AppendFormat("FileIOItem FullPath=(nothing)")
        End If

        If Me.FileHandle IsNot Nothing Then
            ' Reading the handle state may throw; it is ignored so tracing never fails.
            Try
                sb.AppendFormat(", IsClosed={0}", Me.FileHandle.IsClosed)
            Catch ex As Exception
                'No handling required.
            End Try
        End If

        sb.AppendLine()
        sb.AppendFormat("    FileIOGuid={0}, OriginFileTaskId={1}, ClassCreateTime={2:yyyy-MM-dd HH:mm:ss}",
                        Me.FileIOGuid.ToString, Me.OriginFileTaskId.ToString, m_ClassCreateTime)

        sb.AppendLine()
        ' JobState is Nothing once the item has been disposed.
        If JobState Is Nothing Then
            sb.Append("    JobState=Nothing")
        Else
            sb.AppendFormat("    JobDisplayId={0}, JobId={1}", JobState.JobDisplayId, Me.JobState.JobId.ToString)
        End If

        Return sb.ToString
    End Function
#End Region

    Public Function MoveToBackupFolder(ActnPath As ActionPath,
                                       Request As FileTaskRequest) As Boolean

        Dim ret As Boolean

        Dim BackupPath As New MELRADEXPathInfo(cSPI.MELRADEX_NoBackslashAtEnd(ActnPath.BackupFolder) & Request.Subfolder)
        ' This overwrites the item's destination path. The private overload below moves
        ' whatever m_DestinationPathInfo holds.
        m_DestinationPathInfo = New MELRADEXPathInfo(Request.FullPath(ActnPath.IdxPath))

        ' BkupFileCreateDate is passed ByRef so the creation time stamped on the backup can be
        ' handed back through it.
        ret = MoveToBackupFolder(BackupPath, ActnPath.SuperOpenParams.BkupFileCreateDate)

        ' The MovedToBackup flag is set only when the move succeeded.
        If ret Then
            ActnPath.OpenFlags = (ActnPath.OpenFlags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.MovedToBackup)
        End If

        Return ret
    End Function

    Private Function MoveToBackupFolder(BackupFolderPath As MELRADEXPathInfo,
                                        ByRef BkupCreateDate As Long) As Boolean

        Dim PrevTrace As Integer
        Dim UserReadOnlyAccess As Boolean
        Dim UserNoAccess As Boolean

        Dim hFile As SafeFileHandle = Nothing

        Dim ret As Boolean = False
        Try
            PrevTrace = cSPI.MELRADEXEnter(ModuleName & ".MoveToBackupFolder")
            m_LastError = 0

            'make the backup folder in case it does not exist (if it already exists, this returns true also)
            If Not MakeNestedDirs(BackupFolderPath, Nothing, UserReadOnlyAccess, UserNoAccess, Nothing) Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"Unable to create backup folder. Path={BackupFolderPath.FullPath}")
                End If
                ' Exit Try still runs the Finally block, so the trace is exited and ret stays
                ' False.
                Exit Try
            End If

            'we must clear the security descriptor on this file as it stands right now or MoveFile would move the old 
            'security descriptor with the file and it would keep it after we set it again to create/keep directory
            Dim NewSD As New MELRADEXSecurityDescriptor
            NewSD.FilePath = m_DestinationPathInfo
            NewSD.Flags = 0
            NewSD.NetType = 0
            NewSD.SecInfo = SECURITY_INFORMATION.LABEL_SECURITY_INFORMATION Or
                SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
            NewSD.SecurityDescriptor = New CommonSecurityDescriptor(False,
                                                                    False,
                                                                    ControlFlags.DiscretionaryAclAutoInherited Or ControlFlags.SystemAclAutoInherited,
                                                                    Nothing,
                                                                    Nothing,
                                                                    Nothing,
                                                                    Nothing)

            'call this to clear any existing security descriptor
            If Not SetSecurityDescriptor(NewSD) AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                With NewSD
                    Dim LastError = Marshal.GetLastWin32Error()
                    cSPI.cMELRADEXLog.InsertMsg($"Unable to clear security on '{m_DestinationPathInfo.FullPath}'. " & Environment.NewLine &
                                           $"Error=0x{LastError:x}, {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(LastError)}")
                End With
            End If

            'always overwrite
            hFile = CreateFile(m_DestinationPathInfo.InternalPath,
                               AccessFlags.FILE_APPEND_DATA Or AccessFlags.FILE_WRITE_ATTRIBUTES Or AccessFlags.DELETE,
                               ShareFlags.FILE_SHARE_READ,
                               Nothing,
                               CreationFlags.OPEN_EXISTING,
                               FileAttributesAndFlags.FILE_FLAG_BACKUP_SEMANTICS Or FileAttributesAndFlags.FILE_ATTRIBUTE_ARCHIVE,
                               Nothing)
            ' If the file cannot be opened, nothing is moved and False is returned.
            If hFile Is Nothing OrElse hFile.IsInvalid Then
                If cSPI.cMELRADEXLog.LogIsActive Then
                    Dim LastError As Integer = Marshal.GetLastWin32Error()
                    cSPI.cMELRADEXLog.InsertMsg($"Unable to open '{m_DestinationPathInfo.InternalPath}'. " & Environment.NewLine &
                                           $"Error=0x{LastError:x}, {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(LastError)}")
                End If
                Exit Try
            End If

            'force the create date to now, so it appears before any following files
            Dim BackupDate As New System.Runtime.InteropServices.ComTypes.FILETIME
            ' The UTC FILETIME is split into two 32-bit halves and then recombined into
            ' BkupCreateDate, so the caller gets exactly the value stamped on the file. For
            ' example, 0x01DA000012345678 splits into high 0x01DA0000 and low 0x12345678.
            MELRADEX_LongToIntegers(BackupDate.dwHighDateTime, BackupDate.dwLowDateTime, Date.UtcNow.ToFileTimeUtc)
            BkupCreateDate = MELRADEX_IntegersToLong(BackupDate.dwHighDateTime, BackupDate.dwLowDateTime)

            ' A failure to stamp the creation time is only logged; the move still goes ahead.
            If Not ElvaVo.WinAPIs.SetFileTime(hFile, BackupDate, Nothing, Nothing) AndAlso cSPI.cMELRADEXLog.LogIsActive Then
                Dim LastError As Integer = Marshal.GetLastWin32Error()
                cSPI.cMELRADEXLog.InsertMsg($"SetFileTime failed to set Create Time. " &
                                       $"Error=0x{LastError:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(LastError)}")
            End If

            ' Close this handle before MoveFileEx. It was opened sharing only read access, so
            ' the move of the same file would otherwise fail with a sharing violation.
            hFile.Dispose()
            hFile = Nothing

            'create the final path, closing it with a backslash if necessary
            Dim DestPathInfo As New MELRADEXPathInfo(cSPI.MELRADEX_BackslashAtEnd(BackupFolderPath.FullPath) & m_DestinationPathInfo.FileNameAndExt)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"Saving file to backup location={DestPathInfo.InternalPath}")
            End If

            Dim Retries As Integer
            ' Three attempts at most. Retries goes 0, 1, 2 and the loop ends when it passes 2.
            ' Every failure, the last one included, sleeps 1000 ms, so a file that stays
            ' locked adds about three seconds before False is returned.
            Do
                'this will move the descriptor onto the output folder/name
                If Not MoveFileEx(m_DestinationPathInfo.InternalPath,
                                  DestPathInfo.InternalPath,
                                  MoveFileOptions.MOVEFILE_COPY_ALLOWED Or
                                  MoveFileOptions.MOVEFILE_REPLACE_EXISTING Or
                                  MoveFileOptions.MOVEFILE_WRITE_THROUGH) Then
                    'log it
                    Dim ErrCode As APIErrors = Marshal.GetLastWin32Error
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"MoveFile error={ErrCode} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(ErrCode)}")
                    End If
                    'just sleep for a bit to give the system a chance to release the file
                    Thread.Sleep(1000)
                Else
                    ' This is the only place ret becomes True. Every other exit, including an
                    ' exception, returns False.
                    ret = True
                    Exit Try
                End If
                Retries += 1
            Loop Until Retries > 2
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            If hFile IsNot Nothing Then
                hFile.Dispose()
                hFile = Nothing
            End If

            cSPI.MELRADEXExit(PrevTrace)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' This method will return a UTC date if SuperOpen.New????Time is zero (0).
    ''' </summary>
    ''' <param name="FilePath">Dest path to set.</param>
    ''' <param name="SuperOpen">Contains from dates.</param>
    ''' <returns>Last system error, zero (0) if no error.</returns>
    Friend Function SetFileTimes(FilePath As MELRADEXPathInfo,
                                 SuperOpen As MELRADEXFileRequest2) As Integer

        Dim PrevTrace As Integer
        Dim ApiErr As Integer = 0
        Try
            PrevTrace = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            'need to open the destination file to set the new creation date
            If m_FileHandle Is Nothing OrElse
               m_FileHandle.IsInvalid OrElse
               m_FileHandle.IsClosed Then

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"Opening {FilePath.InternalPath}")
                End If

                m_FileHandle = CreateFile(FilePath.InternalPath,
                                          AccessFlags.FILE_WRITE_ATTRIBUTES,
                                          ShareFlags.FILE_SHARE_READ Or ShareFlags.FILE_SHARE_WRITE,
                                          Nothing,
                                          CreationFlags.OPEN_EXISTING,
                                          FileAttributesAndFlags.FILE_FLAG_BACKUP_SEMANTICS,
                                          Nothing)
                ' An open failure returns the Win32 error without touching SuperOpen.
                If m_FileHandle.IsInvalid Then
                    'Log error 
                    ApiErr = Marshal.GetLastWin32Error
                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg($"MELRADEXFileIO::SetFileTimes Unable to open file to set dates. Error=0x{ApiErr:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(ApiErr)}")
                    End If
                    Exit Try
                End If
            End If

            'get the input filedate (do not want filedate to overwrite it)
            Dim CreationDate As New System.Runtime.InteropServices.ComTypes.FILETIME
            Dim LastAccessDate As New System.Runtime.InteropServices.ComTypes.FILETIME
            Dim LastWriteDate As New System.Runtime.InteropServices.ComTypes.FILETIME

            With SuperOpen
                ' This writes the current UTC date back into the caller's SuperOpen; it is not
                ' used by the SetFileTime call below.
                If .NewCreateDate = DBDateZero Then
                    .NewCreateDate = Date.UtcNow
                End If

                ' A time of zero leaves the matching FILETIME at its zeroed default.
                If .NewCreationTime <> 0 Then
                    CreationDate = New System.Runtime.InteropServices.ComTypes.FILETIME
                    MELRADEX_LongToIntegers(CreationDate.dwHighDateTime, CreationDate.dwLowDateTime, .NewCreationTime)
                End If

                If .NewLastAccessTime <> 0 Then
                    LastAccessDate = New System.Runtime.InteropServices.ComTypes.FILETIME
                    MELRADEX_LongToIntegers(LastAccessDate.dwHighDateTime, LastAccessDate.dwLowDateTime, .NewLastAccessTime)
                End If

                If .NewLastWriteTime <> 0 Then
                    LastWriteDate = New System.Runtime.InteropServices.ComTypes.FILETIME
                    MELRADEX_LongToIntegers(LastWriteDate.dwHighDateTime, LastWriteDate.dwLowDateTime, .NewLastWriteTime)
                End If
            End With

            If ElvaVo.WinAPIs.SetFileTime(m_FileHandle,
                           CreationDate,
                           LastAccessDate,
                           LastWriteDate) Then

                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"SetFileTime successful on destination file.")
                End If
                ' Zero is returned only on success.
                ApiErr = 0
            Else
                ApiErr = Marshal.GetLastWin32Error
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"SetFileTime failed on destination. Error=0x{ApiErr:x} {SPIStdBaseWLib.SPIBaseW.DecodeAPIError(ApiErr)}")
                End If
            End If
        Catch AzureEx As RequestFailedException
            'Azure calls lead to SubmitRequest() that wraps exceptions in RequestFailedException. We want to extract
            'the really useful exception.
            If Not disposedValue Then
                SPI_AssertErrAttach(AzureEx)
                Dim MelradexEx As MELRADEXException = cSPI.MELRADEXErr_LastException
                ' The enriched MELRADEXException is thrown when Azure data could be added;
                ' otherwise the original exception is rethrown.
                If AddAzureStorageExceptionData(AzureEx, MelradexEx) Then
                    Throw MelradexEx
                Else
                    Throw
                End If
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' Other exceptions are attached and rethrown, so callers see them as well as the
            ' log.
            Throw
        Finally
            cSPI.MELRADEXExit(PrevTrace)
        End Try

        Return ApiErr
    End Function
End Class
