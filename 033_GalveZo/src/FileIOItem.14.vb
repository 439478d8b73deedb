#Region "                        Imports & Namespace, Module Name"
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports Azure
Imports DallaTix

Imports SPICommonSource
Imports ZendaTec
Imports SPILicenseLib
Imports LandaRia
Imports SPIStdBaseWLib
Imports ElvaVo
Imports ElvaVo.WinAPIs

Partial Friend Class FileIOItem
    Implements IDisposable

#End Region  'Imports & Namespace

#Region "                              Class-Level Objects"
    ' ******************************************************************
    ' *
    ' *                        Module="FileIOItem"
    ' *
    ' ******************************************************************

    ' ********   Class-Level members  *********
    Private m_HashProvider As SPILicenseLib.SPICrypto.Hash.Provider
    ' To detect redundant calls

#End Region  'Class-Level Objects

#Region "                       File Utilities"

    ' ********************************************************************
    ' *
    ' *                        GetArchiveDates
    ' *
    ' ********************************************************************
    ''' <summary>
    ''' Gets the archive Created Date and Last Modified (event) Date
    ''' from the prior copy of the file stored in the archive (.~~A) Path.
    ''' </summary>
    ''' <param name="ArchPath">   Archive path used to open the archive and extract the archive
    '''                           dates (ArchiveCreationDate and ArchiveEventDate). This is a MELRADEXPathInfo object.</param>
    ''' <param name="IsCloudPath">True when ArchPath is a cloud path, otherwise False.</param>
    ''' <param name="ArchiveCreateDate">Returns the archive CreateDate stored in the archive file.</param>
    ''' <param name="ArchiveEventDate">Returns the archive EventDate stored in the archive file.</param>
    Private Function GetArchiveDates(ArchPath As VelvaTec.MELRADEXPathInfo, IsCloudPath As Boolean, ByRef ArchiveCreateDate As Date, ByRef ArchiveEventDate As Date) As Boolean

        Dim SySProcName As String
        Dim SySRetVal As Integer

        Dim ArchDateInfo As MELRADEX_ArchiveDates
        Dim hASAFile As SafeFileHandle = Nothing
        Dim StreamHdr As MELRADEX_SimStream = New MELRADEX_SimStream
        Dim BufferPtr As IntPtr = IntPtr.Zero
        Dim ArchDatesPtr As IntPtr = IntPtr.Zero
        Dim LoadedArchiveDates As Boolean = False
        Dim SimStreamCreate As Boolean
        Dim NumBytesRead As Integer
        Dim OffsetToArchiveDates As Long
        Dim ArchDatesLen As Integer
        Dim LenToRead As Integer
        Dim PtrToRead As IntPtr
        Dim NumRead As Integer
        Dim ManagedReadBuff() As Byte

        Try
            SySProcName = ModuleName & ".GetArchiveDates"
            cSPI.MELRADEXEnter(SySProcName, MELRADEXBase.EnterExitTraceLevels.Level1)
            ' Clears both the thread's Win32 error and m_LastError, so a False result with
            ' ERROR_SUCCESS means no dates were present rather than a failure.
            SetLastError(0)
            Me.m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

            SimStreamCreate = False
            ' Only archive files with the '.~~A' suffix carry dates; anything else returns
            ' False.
            If ArchPath.FileExt = ".~~A" Then
                Dim ArchType As MELRADEXEnums.ArchInternalTypes
                ArchType = ArchiveExtractType(ArchPath.FullPath)

                ' ******************************************************************
                ' *                 Move to Archive Dates Stream Header
                ' *
                ' *   Structure is the 64-bit FileDataTicks. This is the file date.
                ' *   Structure is SimStreamHdr with StreamType=MELRADEX_STREAMTYPE_ARCHIVEDATES.
                ' *
                ' *   The StreamInfo for "File Date" is typically the first stream in the
                ' *   Archive Version Stream. For the MAIN FILE Archive, StreamInfo is
                ' *   typically follows the Version stream. Protection streams may follow
                ' *   in the archive if StreamInfo does not fit in 32K bytes.
                ' ******************************************************************
                Dim StreamHdrSize As Integer

                ' In the cloud, only attribute-create archives carry the dates, as a header of
                ' type MELRADEX_STREAMTYPE_ARCHIVEDATES in m_FileStream. Every other archive
                ' type returns False with no error.
                If IsCloudPath Then
                    If (ArchType <> MELRADEXEnums.ArchInternalTypes.SPIARCH_ATTRCREATEINSIMSTREAM) Then
                        GoTo ExitProc
                    End If
                    ' ***** Attribute Create Archives include ArchiveDates linked stream.
                    ' ***** Position stream to read the linked stream that follows the create stream.
                    m_FileStream.Position = 0
                    StreamHdrSize = Marshal.SizeOf(StreamHdr)
                    Dim ManagedBuff(StreamHdrSize - 1) As Byte
                    ' Each pass reads one header. A short read, including end of stream, ends
                    ' the walk with False and no error code. A match is followed directly by
                    ' the dates structure, and a mismatch skips ahead to the next header.
                    Do
                        ' ***** Read bytes into buffer and return the number of bytes read.
                        NumBytesRead = m_FileStream.Read(ManagedBuff, 0, ManagedBuff.Length)

                        ' ***** If number of bytes read does not equal size of struct, then GET OUT NOW.
                        If NumBytesRead <> StreamHdrSize Then
                            Array.Resize(ManagedBuff, 0)
                            GoTo ExitProc
                        End If

                        ' ***** Allocate memory and copy ManagedBuffer to MemoryBuffer.
                        BufferPtr = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(StreamHdr))
                        ' The bytes go through unmanaged memory so PtrToStructure applies the
                        ' struct's marshalled layout. The block is freed right after use.
                        Marshal.Copy(ManagedBuff, 0, BufferPtr, StreamHdrSize)
                        StreamHdr = CType(Marshal.PtrToStructure(BufferPtr, GetType(MELRADEX_SimStream)), MELRADEX_SimStream)

                        ' ******************************************************************
                        ' *            Found the Database Archive Dates.
                        ' ******************************************************************
                        g_cBaseW.SPI_MemoryFree(BufferPtr)
                        ' Zeroed so the Finally block does not free the same block again.
                        BufferPtr = IntPtr.Zero

                        ' The dates structure sits immediately after its header, which is the
                        ' layout SetArchiveDates writes for cloud paths.
                        If StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES Then
                            ArchDatesLen = Marshal.SizeOf(ArchDateInfo)

                            ReDim ManagedReadBuff(ArchDatesLen - 1)
                            ' ***** Move to Archive Dates. Read bytes into buffer and return the number of bytes read.
                            ' ***** Note that without specifying an offset, the stream is read from the current position.
                            NumRead = m_FileStream.Read(ManagedReadBuff, 0, ArchDatesLen)

                            ' ***** If number of bytes read does not equal size of struct, then GET OUT NOW.
                            If NumRead <> ArchDatesLen Then
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading archive dates: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", NumRead, StreamHdrSize), True, True)
                                ' A truncated dates block is the one cloud failure that sets
                                ' ERROR_INVALID_DATA.
                                Me.m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                                Array.Resize(ManagedReadBuff, 0)
                                GoTo ExitProc
                            End If

                            ' ***** Copy managed buffer to unmanaged memory and load the structure.
                            ArchDatesPtr = g_cBaseW.SPI_MemoryAllocate(ArchDatesLen)
                            Marshal.Copy(ManagedReadBuff, 0, ArchDatesPtr, ArchDatesLen)
                            ArchDateInfo = CType(Marshal.PtrToStructure(ArchDatesPtr, GetType(MELRADEX_ArchiveDates)), MELRADEX_ArchiveDates)

                            ' ******************************************************************
                            ' *                   Load Archive Dates structure
                            ' ******************************************************************
                            g_cBaseW.SPI_MemoryFree(ArchDatesPtr)
                            ' Zeroed so the Finally block does not free the same block again.
                            ArchDatesPtr = IntPtr.Zero

                            ' New Date(ticks) accepts 0 through Date.MaxValue.Ticks. Ticks
                            ' outside that range throw ArgumentOutOfRangeException, which the
                            ' general Catch rethrows. A zeroed structure reads back as
                            ' 0001-01-01 00:00:00.
                            ArchiveCreateDate = New Date(ArchDateInfo.CreateDateTicks)
                            ArchiveEventDate = New Date(ArchDateInfo.EventDateTicks)
                            LoadedArchiveDates = True

                            Array.Resize(ManagedReadBuff, 0)
                            Array.Resize(ManagedBuff, 0)
                            GoTo ExitProc
                        End If

                        ' ***** Not the archive dates header, just continue until EOF or found.
                        Dim WorkPosition As Long
                        WorkPosition = m_FileStream.Position
                        ' Skips the NameLength and DataLength bytes from just after the header
                        ' to reach the next header.
                        m_FileStream.Seek(StreamHdr.DataLength + StreamHdr.NameLength, SeekOrigin.Current)

                    Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES
                    Array.Resize(ManagedBuff, 0)
                    GoTo ExitProc

                End If

                ' ***** This file throws an error when opening the alternate data stream when
                ' ***** that stream does not exist. Changed to use Sim Strem Create for this case.
                Dim InternalNativePath As String
                ' Which container holds the dates depends on the archive type. File-create and
                ' directory-add-create archives keep them in the ':~MELRADEXCr' alternate data
                ' stream, and attribute-create archives keep them inside the file's own stream
                ' data. Other types have no dates and return False.
                Select Case ArchType
                    Case MELRADEXEnums.ArchInternalTypes.SPIARCH_FILECREATEINSIMSTREAM,
                         MELRADEXEnums.ArchInternalTypes.SPIARCH_DIRADDCREATEINSIMSTREAM
                        SimStreamCreate = False
                    Case MELRADEXEnums.ArchInternalTypes.SPIARCH_ATTRCREATEINSIMSTREAM
                        SimStreamCreate = True
                    Case Else
                        GoTo ExitProc
                End Select

                NumBytesRead = 0
                OffsetToArchiveDates = 0
                InternalNativePath = ArchPath.InternalPath(False)
                If SimStreamCreate Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Security stream read from SimStream: {0}", InternalNativePath), True, True)
                Else
                    InternalNativePath &= ":~MELRADEXCr"
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Security stream read from alternate data stream: {0}", InternalNativePath), True, True)
                End If
                ' CreateFile needs FILE_FLAG_BACKUP_SEMANTICS to open a directory handle, so
                ' directory archives can be opened here too. Read and write sharing let the
                ' read proceed while another handle has the archive open.
                hASAFile = WinAPIs.CreateFile(InternalNativePath, MELRADEXEnums.AccessFlags.GENERIC_READ, MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE, Nothing, MELRADEXEnums.CreationFlags.OPEN_EXISTING, CInt(MELRADEXEnums.AttributeFlags.FILE_FLAG_SEQUENTIAL_SCAN Or MELRADEXEnums.AttributeFlags.FILE_FLAG_BACKUP_SEMANTICS), IntPtr.Zero)
                If (hASAFile.IsInvalid) Then
                    Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                    ' Only a missing stream counts as success, and the function still returns
                    ' False so callers see no dates. Any other open error stays in
                    ' m_LastError.
                    If Me.m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND Then
                        ' ***** Directory non-data streams are not required to exist.
                        Me.m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Archive create date stream not found.", True, True)
                    End If
                    GoTo ExitProc

                End If

                ' ******************************************************************
                ' *               Seek to Archive Dates Create Stream Header
                ' ******************************************************************
                If SimStreamCreate Then
                    ' ***** Get bytes in sim data stream.
                    Do
                        ' ***** Read bytes into buffer and return the number of bytes read.
                        If BufferPtr <> IntPtr.Zero Then
                            ' Frees the previous pass's buffer before allocating a new one, so
                            ' at most one header buffer is outstanding.
                            g_cBaseW.SPI_MemoryFree(BufferPtr)
                        End If
                        BufferPtr = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(StreamHdr))
                        If Not ReadFile(hASAFile, BufferPtr, Marshal.SizeOf(StreamHdr), NumBytesRead, IntPtr.Zero) Then
                            Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                            GoTo ExitProc
                        End If

                        ' ***** End of File reached because NumBytesRead returned as 0.
                        ' ***** This is Normal execution if Security is not in stream.
                        If NumBytesRead = 0 Then
                            ' Reaching end of data without a dates header is normal. False is
                            ' returned with m_LastError left at ERROR_SUCCESS.
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("EOF encountered. Archive dates not found.", True, True)
                            GoTo ExitProc
                        End If

                        ' ***** If number of bytes read does not equal size of struct, then GET OUT NOW.
                        If NumBytesRead <> Marshal.SizeOf(StreamHdr) Then
                            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading stream header: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", NumBytesRead, Marshal.SizeOf(StreamHdr)), True, True)
                            ' A partial header means the stream is damaged, and it is reported
                            ' as ERROR_INVALID_DATA rather than as end of data.
                            Me.m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                            GoTo ExitProc
                        End If

                        ' ***** Copy unmanaged pointer buffer to the stream header structure.
                        StreamHdr = CType(Marshal.PtrToStructure(BufferPtr, GetType(MELRADEX_SimStream)), MELRADEX_SimStream)

                        ' ******************************************************************
                        ' *                 Move to Archive Dates Stream Header
                        ' *
                        ' *   Structure is the 64-bit FileDataTicks. This is the file date.
                        ' *   Structure is SimStreamHdr with StreamType=MELRADEX_STREAMTYPE_ARCHIVEDATES.
                        ' *
                        ' *   The StreamInfo for "File Date" is typically the first stream in the
                        ' *   Archive Version Stream. For the MAIN FILE Archive, StreamInfo is
                        ' *   typically follows the Version stream. Protection streams may follow
                        ' *   in the archive if StreamInfo does not fit in 32K bytes.
                        ' ******************************************************************
                        If StreamHdr.Type <> ElvaVo.MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES Then
                            OffsetToArchiveDates = CLng(StreamHdr.DataLength) + StreamHdr.NameLength
                            If Not SetFilePointerEx(hASAFile, OffsetToArchiveDates, 0, SeekOrigin.Current) Then
                                Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Error repositioning to end of sim stream: Error={0}, sizeof(StreamHdr)={1:n0}", Me.m_LastError, Marshal.SizeOf(StreamHdr)), True, True)
                                GoTo ExitProc

                            End If
                        End If
                    Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("StreamHdr: Type={0} , DataLength={1:n0} , Flags={2} , NameLength={3:n0} ", StreamHdr.Type, StreamHdr.DataLength, StreamHdr.Flags, StreamHdr.NameLength), True, True)
                    ' A header with DataLength outside 0 to 32768 or a negative NameLength is
                    ' treated as absent dates, and the function returns False without setting
                    ' an error.
                    If (StreamHdr.DataLength < 0 OrElse StreamHdr.DataLength > 32768 OrElse StreamHdr.NameLength < 0) Then
                        ' ***** Ignore invalid stream header for backward compatibility. This
                        ' ***** situation has been Trapped during development testing.
                        ' ***** Log this for Beta testing.
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Ignoring invalid archive dates. ", True, True)
                        GoTo ExitProc
                    End If
                    '  overall max is 32768
                    OffsetToArchiveDates = StreamHdr.DataLength + StreamHdr.NameLength
                Else
                    ' The alternate data stream holds the dates structure by itself, with no
                    ' stream header in front, so exactly one MELRADEX_ArchiveDates is read
                    ' from offset 0.
                    OffsetToArchiveDates = Marshal.SizeOf(GetType(MELRADEX_ArchiveDates))
                End If
                ' ******************************************************************
                ' *                  Move to Archive Dates.
                ' ******************************************************************
                LenToRead = CInt(OffsetToArchiveDates)
                ' This is zero only when DataLength and NameLength are both 0. A single block
                ' of &H8000 (32768) bytes is then requested instead.
                If LenToRead = 0 Then LenToRead = &H8000 ' max length of one block

                ArchDatesPtr = g_cBaseW.SPI_MemoryAllocate(LenToRead)
                Dim LenRemaining As Integer
                LenRemaining = LenToRead
                ' ***** Start of Absolute Move Read Loop.
                PtrToRead = ArchDatesPtr
                Dim TotalRead As Integer
                TotalRead = 0
                ' Reads until OffsetToArchiveDates bytes are counted. A zero-byte read before
                ' that point means the data ends early and is reported as ERROR_INVALID_DATA.
                ' When OffsetToArchiveDates is 0, the loop stops after the first non-empty
                ' read.
                Do
                    If Not ReadFile(hASAFile, PtrToRead, LenRemaining, NumBytesRead, IntPtr.Zero) Then
                        Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                        GoTo ExitProc
                    End If
                    If NumBytesRead = 0 Then
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Length error encountered while reading archive dates: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}", TotalRead, Marshal.SizeOf(StreamHdr)), True, True)
                        Me.m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                        GoTo ExitProc
                    End If
                    TotalRead += NumBytesRead
                Loop Until TotalRead >= OffsetToArchiveDates
                ' ***** End of Absolute Move Read Loop.

                ' ******************************************************************
                ' *                   Load Archive Dates structure
                ' ******************************************************************
                ArchDateInfo = CType(Marshal.PtrToStructure(ArchDatesPtr, GetType(MELRADEX_ArchiveDates)), MELRADEX_ArchiveDates)
                ' As in the cloud branch, out-of-range ticks throw here and are rethrown by
                ' the general Catch.
                ArchiveCreateDate = New Date(ArchDateInfo.CreateDateTicks)
                ArchiveEventDate = New Date(ArchDateInfo.EventDateTicks)
                LoadedArchiveDates = True

            End If

        Catch oEx As RequestFailedException

            ' After Dispose has run, exceptions are neither logged nor rethrown. The function
            ' then falls through to ExitProc and returns whatever LoadedArchiveDates held,
            ' normally False.
            If Not disposedValue Then
                SPI_AssertErrAttach(oEx, "", "")
                Dim CloudEx As MELRADEXException
                CloudEx = cSPI.MELRADEXErr_LastException
                Dim NewException As Boolean
                NewException = AddAzureStorageExceptionData(oEx, CloudEx)
                If NewException Then
                    Throw CloudEx
                Else
                    Throw
                End If
            End If

        Catch oEx As Exception

            ' ******************************************************************
            ' *                   Unhandled exception raised
            ' *
            ' *  Leave in block comment when not processing unhandled exceptions.
            ' ******************************************************************
            If Not disposedValue Then
                SPI_AssertErrAttach(oEx, "", "")
                Throw
            End If
        Finally

            ' ******************************************************************
            ' *
            ' *                      Release resources
            ' *
            ' ******************************************************************
            If hASAFile IsNot Nothing Then
                hASAFile.Dispose()
                hASAFile = Nothing
            End If
            If ArchDatesPtr <> IntPtr.Zero Then g_cBaseW.SPI_MemoryFree(ArchDatesPtr)
            If BufferPtr <> IntPtr.Zero Then g_cBaseW.SPI_MemoryFree(BufferPtr)
            cSPI.MELRADEXExit(SySRetVal)

        End Try

' Every GoTo ExitProc inside the Try leaves through the Finally block first, so the handle and
' both unmanaged buffers are released on each early exit. The result stays False unless a dates
' structure was actually loaded.
ExitProc:
        Return LoadedArchiveDates

    End Function

    ' ********************************************************************
    ' *
    ' *                      SetArchiveDates
    ' *
    ' ********************************************************************
    ''' <summary>
    ''' Sets the archive Created Date and Last Modified Date on an Archive.
    ''' They indicate the Last Modified date and Time when the file was Archived.
    ''' </summary>
    ''' <param name="ArchPath"></param>
    ''' <param name="IsCloudPath">True when ArchPath is a cloud path, otherwise False.</param>
    ''' <param name="ArchCreateDate">The Create DateTime (creation date) of the Archive.
    '''                                   The system Created DateTime will be used for the File Version
    '''                                   of this historical file, but this date is also stored the Archive.</param>
    ''' <param name="ArchEventDate">The File Last Modified DateTime when the file was Arhived.
    '''                                   This is typically fr a file that has been Deleted, and is thus
    '''                                   an historical file date. If the file is current, then this date
    '''                                   is replaces the file Last Modified datetime used for files only.
    '''                                   The current Last Modified date is carried in the File Version
    '''                                   of the current file.</param>
    Private Function SetArchiveDates(ArchPath As VelvaTec.MELRADEXPathInfo, IsCloudPath As Boolean, ArchCreateDate As Date, ArchEventDate As Date) As Boolean

        Dim SySProcName As String
        Dim SySRetVal As Integer

        Dim ArchiveInfoCreateSimStream As MELRADEX_SimStream
        Dim FilePointerToArchDates As Long
        Dim StreamHdrHandle As IntPtr = IntPtr.Zero
        Dim ArchiveStuctPtr As IntPtr = IntPtr.Zero
        Dim hASAFile As SafeFileHandle = Nothing
        Dim LoadedArchiveDates As Boolean = False

        Try
            SySProcName = ModuleName & ".SetArchiveDates"
            SySRetVal = cSPI.MELRADEXEnter(SySProcName, MELRADEXBase.EnterExitTraceLevels.Level1)
            If ArchPath.FileExt <> ".~~A" Then GoTo ExitProc
            Dim bAppendToFile As Boolean = False
            Dim ArchType As MELRADEXEnums.ArchInternalTypes
            ArchType = ArchiveExtractType(ArchPath.FileNameAndExt)
            ' bAppendToFile True means the dates are appended, with a stream header, to the end
            ' of the file's own data. False means they are written alone into the
            ' ':~MELRADEXCr' alternate data stream. Types other than these three return False.
            Select Case ArchType
                Case MELRADEXEnums.ArchInternalTypes.SPIARCH_FILECREATEINSIMSTREAM,
                     MELRADEXEnums.ArchInternalTypes.SPIARCH_DIRADDCREATEINSIMSTREAM
                    bAppendToFile = False
                Case MELRADEXEnums.ArchInternalTypes.SPIARCH_ATTRCREATEINSIMSTREAM
                    bAppendToFile = True
                Case Else
                    GoTo ExitProc
            End Select

            ' ***********************************************************************
            ' *                     Write the Archive Dates stream data.
            ' *
            ' * NOTE: For archive Create files (see above), the alternate data
            ' *       stream must be "created" within the file because it does not
            ' *       exist as a valid (File System) recognized alternate data stream.
            ' *
            ' * 1) Create the data structure for the Archive Dates stream.
            ' ***********************************************************************
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format(
                    "Writing archive dates to Target path={0}" & Environment.NewLine &
                    "Internal path={1}" & Environment.NewLine &
                    "Create Date={2:yyyy-MM-dd HH:mm:ss}, Event Date={3:yyyy-MM-dd HH:mm:ss}",
                    ArchPath.FullPath, ArchPath.InternalPath(False), ArchCreateDate, ArchEventDate), True, True)
            End If
            Dim InternalPath As String = ArchPath.InternalPath(False)
            Dim NumBytesWritten As Integer = 0
            Dim StreamHdrLength As Integer
            Dim ArchiveDates As MELRADEX_ArchiveDates
            StreamHdrLength = Marshal.SizeOf(ArchiveInfoCreateSimStream)
            ArchiveDates.CreateDateTicks = ArchCreateDate.Ticks
            ArchiveDates.EventDateTicks = ArchEventDate.Ticks

            If IsCloudPath Then
                ' For cloud paths the dates come from m_FileRequest2, and the ArchCreateDate
                ' and ArchEventDate arguments are not used.
                ArchiveDates.CreateDateTicks = m_FileRequest2.NewCreateDate.Ticks
                ArchiveDates.EventDateTicks = m_FileRequest2.NewEventDate.Ticks
                Dim ArchiveDatesLength As Integer
                ArchiveDatesLength = Marshal.SizeOf(ArchiveDates)
                ArchiveInfoCreateSimStream.DataLength = ArchiveDatesLength
                ArchiveInfoCreateSimStream.NameLength = 0
                ArchiveInfoCreateSimStream.Flags = 0
                ArchiveInfoCreateSimStream.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES
                ' Header and dates are packed into one buffer so they land next to each other
                ' in a single write. GetArchiveDates expects the dates directly after their
                ' header.
                Dim WriteBuffer(StreamHdrLength + ArchiveDatesLength - 1) As Byte

                StreamHdrHandle = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(ArchiveInfoCreateSimStream))
                Marshal.StructureToPtr(ArchiveInfoCreateSimStream, StreamHdrHandle, False)
                Marshal.Copy(StreamHdrHandle, WriteBuffer, 0, StreamHdrLength)
                g_cBaseW.SPI_MemoryFree(StreamHdrHandle)
                StreamHdrHandle = IntPtr.Zero

                ArchiveStuctPtr = g_cBaseW.SPI_MemoryAllocate(ArchiveInfoCreateSimStream.DataLength)
                Marshal.StructureToPtr(ArchiveDates, ArchiveStuctPtr, False)
                Marshal.Copy(ArchiveStuctPtr, WriteBuffer, StreamHdrLength, ArchiveDatesLength)
                g_cBaseW.SPI_MemoryFree(ArchiveStuctPtr)
                ArchiveStuctPtr = IntPtr.Zero

                Try
                    ' During an S3 multi-part upload the block is sent as a part. Otherwise it
                    ' goes to m_FileStream at its current position, so the stream must already
                    ' be positioned where the block belongs.
                    If Me.m_AmazonS3Services IsNot Nothing AndAlso Me.m_AmazonS3Services.IsMultiPartUpload Then
                        Me.m_AmazonS3Services.S3WritePart(StreamHdrLength + ArchiveDatesLength, WriteBuffer, 0)
                    Else
                        m_FileStream.Write(WriteBuffer, 0, StreamHdrLength + ArchiveDatesLength)
                    End If
                    LoadedArchiveDates = True
                Catch ex As Exception
                    ' Write failures here are only logged and are not rethrown.
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing archive dates stream. Error={0}", ex.Message), True, True)
                End Try

                Array.Resize(WriteBuffer, 0)
                GoTo ExitProc

            End If

            ' ****************************************************************
            ' *                       Write Dates to File
            ' *
            ' *
            ' * 2) If file target already exists, open it.
            ' *    If BOTH file and ADS target are MELRADEX-written archive, the Set EOF
            ' *    after the Create Archive Dates stream.
            ' *    If target is CREATE archive (older legacy or new ADS, set
            ' *    the Set EOF before the Create Archive Dates stream.
            ' ****************************************************************
            NumBytesWritten = 0
            If bAppendToFile Then
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Writing archive dates to: " & InternalPath, True, True)
                ' Opened for exclusive write with OPEN_EXISTING, so the call fails if the
                ' archive is missing or open elsewhere. The failure is logged and False is
                ' returned.
                hASAFile = WinAPIs.CreateFile(InternalPath, MELRADEXEnums.AccessFlags.GENERIC_WRITE, 0, IntPtr.Zero, MELRADEXEnums.CreationFlags.OPEN_EXISTING, CInt(MELRADEXEnums.AttributeFlags.FILE_FLAG_SEQUENTIAL_SCAN Or MELRADEXEnums.AttributeFlags.FILE_FLAG_BACKUP_SEMANTICS), IntPtr.Zero)
            Else
                InternalPath &= ":~MELRADEXCr"
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Writing archive dates to: " & InternalPath, True, True)
                ' CREATE_ALWAYS creates the alternate data stream or truncates an existing
                ' one, so earlier dates are replaced rather than appended.
                hASAFile = WinAPIs.CreateFile(InternalPath, MELRADEXEnums.AccessFlags.GENERIC_WRITE, 0, IntPtr.Zero, MELRADEXEnums.CreationFlags.CREATE_ALWAYS, CInt(MELRADEXEnums.AttributeFlags.FILE_FLAG_SEQUENTIAL_SCAN Or MELRADEXEnums.AttributeFlags.FILE_FLAG_BACKUP_SEMANTICS), IntPtr.Zero)
            End If

            If hASAFile.IsInvalid Then
                Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("Open file error while processing streams. Error={0} {1}", Me.m_LastError, SPIBaseW.DecodeAPIError(CInt(Me.m_LastError))), True, True)
                GoTo ExitProc

            End If

            If bAppendToFile Then
                ' ***********************************************************************
                ' *               Seek to EOF before writing the header stream
                ' *
                ' * When we are writing the file dates to the end of file, we must move
                ' * the archive file pointer to the end of the file before performing the
                ' * write operation.
                ' ***********************************************************************
                WinAPIs.SetLastError(0)
                ' Appends after existing data. FilePointerToArchDates receives the new end
                ' offset.
                If Not SetFilePointerEx(hASAFile, 0, FilePointerToArchDates, SeekOrigin.End) Then
                    Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("SetFilePointerEx error={0} {1}", Me.m_LastError, SPIBaseW.DecodeAPIError(CInt(Me.m_LastError))), True, True)
                    GoTo ExitProc

                End If
            Else
                cSPI.cMELRADEXLog.InsertMsg("Setting EOF in SetArchiveDates", True, True)
                ' The stream was just created or truncated and its pointer is at 0, so this
                ' leaves it empty before the dates are written.
                SetEndOfFile(hASAFile)
            End If

            ' ******************************************************************
            ' *                   Write Archive Dates Stream Header to disk.
            ' ******************************************************************
            ArchiveInfoCreateSimStream.DataLength = Marshal.SizeOf(ArchiveDates)
            ArchiveInfoCreateSimStream.NameLength = 0
            ArchiveInfoCreateSimStream.Flags = 0
            ArchiveInfoCreateSimStream.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_STREAMTYPE_ARCHIVEDATES
            StreamHdrHandle = g_cBaseW.SPI_MemoryAllocate(Marshal.SizeOf(ArchiveInfoCreateSimStream))
            Marshal.StructureToPtr(ArchiveInfoCreateSimStream, StreamHdrHandle, False)
            ' Only the appended form carries a header. The alternate data stream holds the
            ' bare dates structure, which is what GetArchiveDates reads from ':~MELRADEXCr'.
            If bAppendToFile Then
                If Not WriteFile(hASAFile, StreamHdrHandle, Marshal.SizeOf(ArchiveInfoCreateSimStream), NumBytesWritten, IntPtr.Zero) Then
                    Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing sim header. Error={0} {1}", Me.m_LastError, SPIBaseW.DecodeAPIError(CInt(Me.m_LastError))), True, True)
                    GoTo ExitProc

                End If
            End If

            ' ***********************************************************************
            ' *                  Write Archive Dates Stream to disk.
            ' ***********************************************************************
            ArchiveStuctPtr = g_cBaseW.SPI_MemoryAllocate(ArchiveInfoCreateSimStream.DataLength)
            Marshal.StructureToPtr(ArchiveDates, ArchiveStuctPtr, False)
            If Not WriteFile(hASAFile, ArchiveStuctPtr, ArchiveInfoCreateSimStream.DataLength, NumBytesWritten, IntPtr.Zero) Then
                Me.m_LastError = CType(Marshal.GetLastWin32Error, WinAPIs.APIErrors)
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing archive dates stream. Error={0} {1}", Me.m_LastError, SPIBaseW.DecodeAPIError(CInt(Me.m_LastError))), True, True)
                GoTo ExitProc

            End If

            ' True only once the writes above returned success; any earlier exit leaves it
            ' False.
            LoadedArchiveDates = True

        Catch oEx As RequestFailedException

            If Not disposedValue Then
                SPI_AssertErrAttach(oEx, "", "")
                Dim CloudEx As MELRADEXException
                CloudEx = cSPI.MELRADEXErr_LastException
                Dim NewException As Boolean
                NewException = AddAzureStorageExceptionData(oEx, CloudEx)
                If NewException Then
                    Throw CloudEx
                Else
                    Throw
                End If
            End If

        Catch oEx As Exception

            ' ******************************************************************
            ' *                   Unhandled exception raised
            ' *
            ' *  Leave in block comment when not processing unhandled exceptions.
            ' ******************************************************************
            If Not disposedValue Then
                SPI_AssertErrAttach(oEx, "", "")
                Throw
            End If
        Finally

            ' ******************************************************************
            ' *
            ' *                      Release resources
            ' *
            ' ******************************************************************
            If hASAFile IsNot Nothing Then
                hASAFile.Dispose()
                hASAFile = Nothing
            End If
            ' These buffers are still set only when an exit happened between allocation and
            ' the explicit free.
            If StreamHdrHandle <> IntPtr.Zero Then
                g_cBaseW.SPI_MemoryFree(StreamHdrHandle)
            End If
            If ArchiveStuctPtr <> IntPtr.Zero Then
                g_cBaseW.SPI_MemoryFree(ArchiveStuctPtr)
            End If
            cSPI.MELRADEXExit(SySRetVal)

        End Try

ExitProc:
        Return LoadedArchiveDates

    End Function

    ' ********************************************************************
    ' *
    ' *                        ArchiveExtractType
    ' *
    ' *  Function returning one of the MELRADEXEnums.ArchInternalTypes,
    ' *  based on the archive type character in the file name.
    ' ********************************************************************
    Public Shared Function ArchiveExtractType(FileName As String) As MELRADEXEnums.ArchInternalTypes

        ' ********************************************************************
        ' *
        ' *  Archiv filenames are 50 bytes or Less (truncated)
        ' *
        ' ********************************************************************
        ArchiveExtractType = MELRADEXEnums.ArchInternalTypes.SPIARCH_STDFILE
        ' The suffix check is case-sensitive, so '.~~a' is treated as a standard file. Names
        ' without the suffix, and names whose type character matches none of the MFTEnums
        ' values, return SPIARCH_STDFILE.
        If FileName.EndsWith(".~~A") = True Then
            Dim ArchiveType As String
            ' Takes the character just before '.~~A'. For 'abcX.~~A' (length 8) the index is
            ' 3, the 'X'. A name of exactly '.~~A' gives index -1 and throws
            ' ArgumentOutOfRangeException.
            ArchiveType = FileName.Substring(Len(FileName) - 5, 1)
            If ArchiveType = MFTEnums.ArchFT_File Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_ACTUALFILE
            ElseIf ArchiveType = MFTEnums.ArchFT_Attr Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_ATTRIBUTESNLINKEDSTREAMS
            ElseIf ArchiveType = MFTEnums.ArchFT_Delete Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_DELETEFILE
            ElseIf ArchiveType = MFTEnums.ArchFT_DirAdd Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_ADDDIRECTORY
            ElseIf ArchiveType = MFTEnums.ArchFT_DirDel Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_REMOVEDIR
            ElseIf ArchiveType = MFTEnums.ArchFT_AttrCr Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_ATTRCREATEINSIMSTREAM
            ElseIf ArchiveType = MFTEnums.ArchFT_DirAddCr Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_DIRADDCREATEINSIMSTREAM
            ElseIf ArchiveType = MFTEnums.ArchFT_FileCr Then
                Return MELRADEXEnums.ArchInternalTypes.SPIARCH_FILECREATEINSIMSTREAM
            End If
        End If
    End Function

#End Region  'File Utilities

#Region "                          Initialize Hash Code"

    ' ********************************************************************
    ' *
    ' *                        InitializeNewHash
    ' *
    ' ********************************************************************
    ''' <summary>
    '''  Instantiate a hash Object and set Hash Provider.
    ''' </summary>
    Public Sub InitializeNewHash(HashProvider As SPICrypto.Hash.Provider)

        ' The provider is recorded before the hash object is built. Each call replaces
        ' m_clsHash with a new instance.
        m_HashProvider = HashProvider
        If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg(String.Format(ModuleName & ".InitializeNewHash for HashProvider={0}", HashProvider), True, True)
        End If
        m_clsHash = New SPILicenseLib.SPICrypto.Hash(HashProvider)

    End Sub

    ' ********************************************************************
    ' *
    ' *                     Get Best Hash Provider
    ' *
    ' ********************************************************************
    ''' <summary>
    '''  Get the Hash Provider used for file hashing on the current system.
    ''' </summary>
    Private Shared _BestHashProvider As SPICrypto.Hash.Provider
    Friend Shared ReadOnly Property BestHashProvider As SPICrypto.Hash.Provider
        Get
            ' Zero marks the provider as not yet chosen, so the value is computed once and
            ' then reused by every instance.
            If _BestHashProvider <> 0 Then Return _BestHashProvider
            ' Both branches choose FIPS, so the result is the same whatever the Windows major
            ' version.
            If Environment.OSVersion.Version.Major < 6 Then
                _BestHashProvider = SPICrypto.Hash.Provider.FIPS
            Else
                _BestHashProvider = SPICrypto.Hash.Provider.FIPS
            End If
            Return _BestHashProvider
        End Get
    End Property

#End Region  'Initialize Hash Code

End Class
