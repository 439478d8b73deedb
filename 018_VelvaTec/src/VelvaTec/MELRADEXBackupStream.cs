/*
 * Presents a file's Win32 backup sequence as a System.IO.Stream. It reads the sequence with
 * BackupRead and BackupSeek, and writes one with BackupWrite, on a handle the caller supplies. A
 * first call to NumberOfStreams scans every stream header once, filling m_StreamHdrs with each
 * stream's size, its starting offset in a data-only position space and whether Read should emit
 * it, then rewinds. Read replays that list, so the scan must come first; with an empty list Read
 * returns 0. For each stream marked for processing, Read returns the 20-byte WIN32_STREAM_ID and
 * name taken from the list, followed by the data, and it skips unmarked streams by seeking.
 * Position, Length and Seek count data bytes only, and moving backwards restarts the backup read
 * context from the start of the file.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;
using System.Collections.Generic;
using Microsoft.Win32.SafeHandles;
using System.IO;
using System.Threading;
using static ElvaVo.WinAPIs;

//..............................................................
namespace VelvaTec
{
  using static MELRADEXBaseSource;
  using static IOHelper;
  using MELRADEXEvents = LandaRia.MELRADEXBase.EventCategory;

  /// <summary>
  /// Keeps one backup read context and one backup write context for the same handle; each is opened
  /// by its first BackupRead or BackupWrite call and ended by an abort call.
  /// </summary>
  public class MELRADEXBackupStream : System.IO.Stream
  {
    private const string ModuleName = "MELRADEXBackupStream";
    /// <summary>
    /// Stream headers found by the scan, in sequence order. Read walks them by m_CurrentHeaderIndex
    /// and checks each header it reads from the file against the matching entry; Dispose sets the
    /// list to null.
    /// </summary>
    private List<FileStreamHeader> m_StreamHdrs = new List<FileStreamHeader>();
    /// <summary>
    /// Data bytes still unread in the current stream; zero makes Read fetch the next header before
    /// reading any data.
    /// </summary>
    private long m_BytesLeftInStream;
    /// <summary>
    /// Leading bytes of the last buffer Read returned that are header rather than stream data: 20
    /// plus the name length, plus 8 for a sparse block, or 0 when no header was emitted.
    /// </summary>
    private int m_HeaderBytesInBuffer;
    /// <summary>
    /// Data offset inside the current stream; set back to 0 whenever a new header is taken.
    /// </summary>
    private long m_CurStreamPosn;
    /// <summary>
    /// Position in a space that counts the data bytes of all streams in sequence and never counts
    /// header bytes.
    /// </summary>
    private long m_CurFilePosition;
    /// <summary>
    /// Index into m_StreamHdrs of the stream whose header was read last; -1 means no header has
    /// been read since the sequence was started.
    /// </summary>
    private int m_CurrentHeaderIndex = -1;
    private int m_NumIOs;
    private IntPtr m_ptrStreamHdr = IntPtr.Zero;
    /// <summary>
    /// Context that BackupWrite keeps between calls; nonzero means a write sequence is open and
    /// must be ended with an abort call.
    /// </summary>
    private IntPtr m_BackupWriteContext = IntPtr.Zero;
    /// <summary>
    /// Context that BackupRead and BackupSeek share between calls; nonzero means a read sequence is
    /// open at some point inside the backup data.
    /// </summary>
    private IntPtr m_BackupReadContext = IntPtr.Zero;
    private bool m_Comparing;
    private bool m_BackupSecurity;
    private bool m_RestoreSecurity;
    private bool m_CopySecurity;
    private bool m_ArchSecurity;
    private FileAccess m_StreamAccess;
    private long m_FileSize;
    private bool m_HasNonDataStreams;
    private bool m_ReparsePointFound;
    private bool m_EAStreamFound;
    private bool m_CopyReparseStream;
    /// <summary>
    /// Last error from the header scan; also set to 50 when an uncopied reparse point was found, so
    /// callers see a zero stream count together with an error.
    /// </summary>
    private int m_LastError;
    private string m_TraceJobId = "";
    private bool m_IsRestoreCopy;

    private SafeFileHandle m_FileHandle;
    private int _NumberOfStreams;

    //.............................................
    public MELRADEXBackupStream(SafeFileHandle FileHandle,
                               bool ReadingForCompare,
                               bool CopyingSecurity,
                               bool BackupSecurity,
                               bool RestoreSecurity,
                               bool ArchSecurity,
                               bool CopyReparseStream,
                               FileAccess StreamAccess,
                               string TraceJobId,
                               bool IsRestoreCopy)
    {
      int wi = 0;
      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodBase.GetCurrentMethod().Name);

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("CopyingSecurity={0}, BackupSecurity={1}, RestoreSecurity={2}",
                                          CopyingSecurity, BackupSecurity, RestoreSecurity) +
                                 Environment.NewLine +
                                      string.Format("    ArchSecurity={0}, CopyReparseStream={1}, IsRestoreCopy={2}, ReadingForCompare={3}",
                                          ArchSecurity, CopyReparseStream, IsRestoreCopy, ReadingForCompare), true, true);
        }

        // Only the handle and flags are stored here; no I/O happens until the header scan or the
        // first Read.
        m_FileHandle = FileHandle;
        m_Comparing = ReadingForCompare;
        m_BackupSecurity = BackupSecurity;
        m_RestoreSecurity = RestoreSecurity;
        m_CopySecurity = CopyingSecurity;
        m_ArchSecurity = ArchSecurity;
        m_StreamAccess = StreamAccess;
        m_CopyReparseStream = CopyReparseStream;
        m_TraceJobId = TraceJobId;
        m_IsRestoreCopy = IsRestoreCopy;
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        cMELRADEX.MELRADEXExit(wi);
      }
    }

    /// <summary>
    /// Set during the scan when an extended-attribute stream is met; that stream is never emitted
    /// by Read.
    /// </summary>
    public bool EAStreamFound
    {
      get
      {
        return m_EAStreamFound;
      }
    }

    /// <summary>
    /// Set during the scan when a reparse stream is met while m_CopyReparseStream is false; that
    /// stream is then skipped, and the stream count is reported as 0.
    /// </summary>
    public bool ReparsePointFound
    {
      get
      {
        return m_ReparsePointFound;
      }
    }

    /// <summary>
    /// Runs the header scan on first use. The count covers only streams marked for processing and
    /// is 0 when an uncopied reparse point was found. If the scan finds no headers, the list stays
    /// empty and each later call scans again.
    /// </summary>
    public int NumberOfStreams
    {
      get
      {
        if (m_StreamHdrs.Count == 0)
        {
          GetStreamHeaders();
        }

        return _NumberOfStreams;
      }
    }

    /// <summary>
    /// Returns a new list, so callers cannot add or remove entries; FileStreamHeader is a reference
    /// type, so the entries themselves are shared.
    /// </summary>
    public List<FileStreamHeader> HeaderList()
    {
      return new List<FileStreamHeader>(m_StreamHdrs);
    }

    /// <summary>
    /// True when the scan met a security, link, property, sparse or unknown stream, an emitted
    /// object id stream, or a copied reparse stream.
    /// </summary>
    public bool HasNonDataStreams
    {
      get
      {
        return m_HasNonDataStreams;
      }
    }

    //.........................................................
    public override bool CanRead
    {
      get
      {
        // CanRead and CanWrite follow only the FileAccess given at construction and do not query
        // the handle.
        return ((m_StreamAccess & FileAccess.Read) != 0);
      }
    }

    public override bool CanSeek
    {
      get
      {
        // Reports seeking, but Seek rejects SeekOrigin.End and moves backwards by restarting the
        // read context.
        return true;
      }
    }

    public override bool CanWrite
    {
      get
      {
        return ((m_StreamAccess & FileAccess.Write) != 0);
      }
    }

    public int LastError
    {
      get
      {
        return m_LastError;
      }
    }

    public bool EndOfStream
    {
      get
      {
        bool bRetVal = false;

        bRetVal = false;
        // False before any header has been read, even for an empty sequence; after that it is true
        // once the current stream's data is used up.
        if (m_CurrentHeaderIndex != -1)
        {
          bRetVal = (m_BytesLeftInStream == 0);
        }

        return bRetVal;
      }
    }

    public int HeaderBytesInLastBuffer
    {
      get
      {
        return m_HeaderBytesInBuffer;
      }
    }

    public StreamIds StreamId
    {
      get
      {
        // Id of the current stream as stored in the list, which may differ from the header in the
        // file where the scan rewrote it; 0 before the first header.
        StreamIds retVal = 0;

        if (m_CurrentHeaderIndex != -1)
        {
          retVal = m_StreamHdrs[m_CurrentHeaderIndex].StreamId;
        }

        return retVal;
      }
    }

    public string StreamName
    {
      get
      {
        // Name of the current stream from the list, or an empty string before the first header.
        string retVal = "";

        if (m_CurrentHeaderIndex != -1)
        {
          retVal = m_StreamHdrs[m_CurrentHeaderIndex].StreamName;
        }

        return retVal;
      }
    }

    //.....................................................
    public override void Flush()
    {
      // Ends the read sequence by calling BackupRead with abort set and no buffer. A failure is
      // only logged, and the field is zeroed in every case, so a later BackupRead opens a new
      // context.
      if (m_BackupReadContext != IntPtr.Zero)
      {
        int wi = 0;

        if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle,
                                  IntPtr.Zero,
                                  0,
                                  ref wi,
                                  true,
                                  m_BackupSecurity,
                                  ref m_BackupReadContext))
        {

          int err = Marshal.GetLastWin32Error();
          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Release Error=0x{0:x} {1}",
                                                 err,
                                                 SPIBaseW.DecodeAPIError(err)),
                                                 true, true);
          }
        }

        m_BackupReadContext = IntPtr.Zero;
      }

      // The write context is ended the same way, using m_RestoreSecurity as the security flag, and
      // the field is zeroed afterwards.
      if (m_BackupWriteContext != IntPtr.Zero)
      {
        int wi = 0;

        ElvaVo.WinAPIs.BackupWrite(m_FileHandle, IntPtr.Zero, 0, ref wi, true,
                                m_RestoreSecurity,
                                ref m_BackupWriteContext);

        m_BackupWriteContext = IntPtr.Zero;
      }
    }

    /// <summary>
    /// FlushFileBuffers from kernel32; SetLastError lets Marshal.GetLastWin32Error read its failure
    /// code.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    private static extern bool FlushFileBuffers(SafeFileHandle hFile);

    /// <summary>
    /// As FileStream.Flush(bool): Flush(), then with flushToDisk the file's buffers are written to disk.
    /// </summary>
    public void Flush(bool flushToDisk)
    {
      Flush();
      // FlushFileBuffers runs first in this condition. Its failure is only logged, only while
      // logging is active, and is never thrown.
      if (flushToDisk && !FlushFileBuffers(m_FileHandle) && cMELRADEX.cMELRADEXLog.LogIsActive)
      {
        int err = Marshal.GetLastWin32Error();
        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("FlushFileBuffers Error=0x{0:x} {1}", err, SPIBaseW.DecodeAPIError(err)), true, true);
      }
    }

    //.....................................................
    public override long Length
    {
      get
      {
        // Sum of the Size fields of every header the scan reached, processed or not, or the value
        // last given to SetLength; header bytes are not included, and the value is 0 before the
        // scan.
        return m_FileSize;
      }
    }

    //..............................................
    public override long Position
    {
      get
      {
        return m_CurFilePosition;
      }
      set
      {
        if (!CanSeek)
        {
          throw new NotSupportedException("Seeking not supported.");
        }

        // A value of 0 takes Seek's rewind path, which ends the read context and moves the file
        // pointer back to 0.
        m_CurFilePosition = Seek(value, SeekOrigin.Begin);
      }
    }

    //...................................
    public bool EOF
    {
      get
      {
        // Compares the data-only position with Length; before the scan both are 0, so EOF is true.
        return (m_CurFilePosition == m_FileSize);
      }
    }

    public long StreamPosition
    {
      get
      {
        return m_CurStreamPosn;
      }
    }

    public long StreamLength
    {
      get
      {
        long lRetVal = 0;

        // Before the first header it reports the first stream's size, which requires the list to
        // be non-empty.
        if (m_CurrentHeaderIndex == -1)
        {
          lRetVal = m_StreamHdrs[0].Size;
        }
        else
        {
          lRetVal = m_StreamHdrs[m_CurrentHeaderIndex].Size;
        }

        return lRetVal;
      }
    }

    public long CurrentStreamFileOffset
    {
      get
      {
        long lRetVal = 0;

        // StreamOffset is the data position where the stream starts, except for sparse blocks,
        // whose StreamOffset holds the 64-bit offset read after their header.
        if (m_CurrentHeaderIndex == -1)
        {
          lRetVal = 0;
        }
        else
        {
          lRetVal = m_StreamHdrs[m_CurrentHeaderIndex].StreamOffset;
        }

        return lRetVal;
      }
    }

    //...................................
    public int StreamHeaderLength
    {
      get
      {
        int iRetVal = 0;


        // 20 is the size of the fixed part of WIN32_STREAM_ID (id, attributes, 64-bit size, name
        // size), and the name length follows. This requires m_CurrentHeaderIndex to be 0 or more.
        iRetVal = m_StreamHdrs[m_CurrentHeaderIndex].StreamNameLength + 20;


        return iRetVal;
      }
    }

    //...................................
    public long NextStreamLength
    {
      get
      {
        long retVal = 0;

        retVal = 0;
        // The Next properties search past the current index for the first stream marked for
        // processing, which is the one Read emits next. They give 0, or an empty string, when none
        // is left.
        for (int i = m_CurrentHeaderIndex + 1; i < m_StreamHdrs.Count; i++)
        {
          if (m_StreamHdrs[i].ProcessStream)
          {
            retVal = m_StreamHdrs[i].Size;
            break;
          }
        }

        return retVal;
      }
    }

    //...................................
    public int NextStreamHeaderLength
    {
      get
      {
        int iRetVal = 0;

        iRetVal = 0;
        for (int i = m_CurrentHeaderIndex + 1; i < m_StreamHdrs.Count; i++)
        {
          if (m_StreamHdrs[i].ProcessStream)
          {
            // Header length of that next processed stream: 20 fixed bytes plus its name length.
            iRetVal = m_StreamHdrs[i].StreamNameLength + 20;
            break;
          }
        }

        return iRetVal;
      }
    }

    //...................................
    public StreamIds NextStreamId
    {
      get
      {
        StreamIds retVal = 0;

        for (int i = m_CurrentHeaderIndex + 1; i < m_StreamHdrs.Count; i++)
        {
          if (m_StreamHdrs[i].ProcessStream)
          {
            retVal = m_StreamHdrs[i].StreamId;
            break;
          }
        }

        return retVal;
      }
    }

    //...................................
    public string NextStreamName
    {
      get
      {
        string retVal = null;

        // Starts from an empty string rather than null, so a failed search gives "".
        retVal = "";
        for (int i = m_CurrentHeaderIndex + 1; i < m_StreamHdrs.Count; i++)
        {
          if (m_StreamHdrs[i].ProcessStream)
          {
            retVal = m_StreamHdrs[i].StreamName;
            break;
          }
        }

        return retVal;
      }
    }

    //.........................................................
    public void RepositionToStream(StreamIds StreamId,
                                   string StreamName,
                                   bool PositionPastHeader)
    {
      // Finds the first entry that matches both id and name, rewinds, and seeks to that stream's
      // recorded data offset. With PositionPastHeader the stream's header is also read, so the
      // next Read continues into its data instead of emitting the header again. A miss throws
      // message 5001.
      int wi = 0;
      bool bFound = false;

      try
      {

        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".RepositionToStream");

        // NumberOfStreams runs the scan if it has not run yet. A count of 0, such as after an
        // uncopied reparse point, falls through to the exception.
        if (NumberOfStreams != 0)
        {
          int iLoop = 0;
          for (iLoop = 0; iLoop < m_StreamHdrs.Count; iLoop++)
          {
            if ((m_StreamHdrs[iLoop].StreamId == StreamId) &&
                (m_StreamHdrs[iLoop].StreamName == StreamName))
            {
              bFound = true;
              break;
            }
          }

          if (bFound)
          {

            // Rewinding resets the context and counters, so the Seek below counts from data
            // position 0 and reads the first header itself.
            RepositionToStart();

            // For a stream after the first, Seek ends where the previous stream's data runs out,
            // before the target stream's header has been read.
            Seek(m_StreamHdrs[iLoop].StreamOffset, SeekOrigin.Begin);

            // Index 0 here means Seek has already consumed the first header, so that header is not
            // read again.
            if (PositionPastHeader && (m_CurrentHeaderIndex != 0))
            {
              //need to position past header
              int bytesRead = 0;
              WinAPIs.WIN32_STREAM_ID streamHdr = new WinAPIs.WIN32_STREAM_ID();
              string name = string.Empty;

              var lastError = GetNextStreamHeader(ref bytesRead, ref streamHdr, ref name);
              if (lastError != WinAPIs.APIErrors.ErrorSuccess)
              {
                throw new MELRADEXException(cMELRADEX, null, LastError < 0 ? LastError : 0 - LastError, MELRADEX_Msg(5001),
                                       MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");

              }

              // The header just read belongs to the next entry in the list, so the index and the
              // remaining byte count move on to it.
              m_CurrentHeaderIndex++;
              m_BytesLeftInStream = streamHdr.Size;
            }

            return;
          }
        }

        // Reached when the scan found no processed streams or no entry matched the id and name.
        throw new MELRADEXException(cMELRADEX, null, LastError < 0 ? LastError : 0 - LastError, MELRADEX_Msg(5001),
                                       MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");

      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        cMELRADEX.MELRADEXExit(wi);
      }
    }

    //.............................................
    public override int Read(byte[] buffer, int offset, int count)
    {
      // Fills buffer from offset with at most one header followed by data from a single stream;
      // one call never moves into the next stream's data. The unmanaged staging buffer is sized
      // from offset to the end of the array, not from count. The result includes header bytes, and
      // HeaderBytesInLastBuffer tells the caller how many there are.
      int RetVal = 0;
      int wi = 0;
      int BytesToRead = count;
      int BytesRead = 0;
      int BytesAvailableInBuffer = 0;
      FileStreamHeader StreamHdr = null;
      IntPtr MarshalledBuffer = IntPtr.Zero;



      RetVal = 0;
      try
      {
        cMELRADEX.LogTaskId = m_TraceJobId;
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".Read");

        cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Reading Count={0:n0}, Offset={1:n0}, buffer.length={2:n0}, m_CurrentHeaderIndex={3:n0}, m_BytesLeftInStream={4:n0}",
                                             count, offset, buffer.Length, m_CurrentHeaderIndex, m_BytesLeftInStream), true, true);

        // Cleared first so that a call emitting no header reports 0 header bytes.
        m_HeaderBytesInBuffer = 0;

        // Room is measured from offset to the end of the array; an offset at or past the end
        // throws.
        BytesAvailableInBuffer = buffer.Length - offset;
        if (BytesAvailableInBuffer <= 0)
        {
          throw new ApplicationException("BytesAvailableInBuffer <= 0");
        }

        MarshalledBuffer = g_cBaseW.SPI_MemoryAllocate(BytesAvailableInBuffer);
        IntPtr pos = IntPtr.Zero;
        pos = MarshalledBuffer;

        if (m_CurrentHeaderIndex != -1)
        {
          StreamHdr = m_StreamHdrs[m_CurrentHeaderIndex];
          // The remainder is recomputed from the entry's size and the stream position rather than
          // taken from the field.
          m_BytesLeftInStream = StreamHdr.Size - m_CurStreamPosn;
        }

        // A zero remainder means the current stream is finished, or no header has been read since
        // the rewind, which leaves m_BytesLeftInStream at 0.
        if (m_BytesLeftInStream == 0)
        {
          int bytesRead = 0;
          WinAPIs.WIN32_STREAM_ID hdr = new WinAPIs.WIN32_STREAM_ID();
          string name = "";



          //need to get stream header
          do
          {
            m_CurrentHeaderIndex++;
            // Running off the end of the list ends the sequence; 0 is returned because nothing has
            // been copied yet.
            if (m_CurrentHeaderIndex == m_StreamHdrs.Count)
            {
              return BytesRead;
            }

            StreamHdr = m_StreamHdrs[m_CurrentHeaderIndex];

            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg("Processing: " + StreamHdr.ToString(), true, true);
            }

            m_NumIOs++;

            bool tryReadAgain = false;
            int retryCount = 0;
            do
            {
              tryReadAgain = false;
              // A sharing violation is retried up to 10 times, 500 ms apart. Before each retry,
              // RepositionToStream moves back to this stream's recorded offset, and the index is
              // advanced once so it names this stream again. Any other error, or an eleventh
              // violation, throws message 5002.
              var errorCode = GetNextStreamHeader(ref bytesRead, ref hdr, ref name);
              if (errorCode != WinAPIs.APIErrors.ErrorSuccess)
              {
                if ((errorCode == WinAPIs.APIErrors.ErrorSharingViolation) && (retryCount < 10))
                {
                  try
                  {
                    RepositionToStream(m_StreamHdrs[m_CurrentHeaderIndex].StreamId, m_StreamHdrs[m_CurrentHeaderIndex].StreamName, false);
                    m_CurrentHeaderIndex++;
                  }
                  catch (Exception e)
                  {
                    MELRADEX_AssertErrAttach(e);
                    throw;
                  }

                  Thread.Sleep(500);
                  retryCount++;
                  tryReadAgain = true;
                }
                else
                {
                  throw new MELRADEXException(cMELRADEX, null, 0, string.Format(MELRADEX_Msg(5002),
                                        errorCode),
                                        MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");
                }
              }

            }
            while (tryReadAgain);

            // A header read of 0 bytes means the backup sequence has ended; Read returns 0 with
            // nothing copied.
            if (bytesRead == 0)
            {
              //end of stream
              return BytesRead;
            }

            // The id in the file's header is compared with the list entry, and any difference
            // throws.
            if (StreamHdr.StreamId != hdr.dwStreamId)
            {
              throw new MELRADEXException(cMELRADEX, null, 0,
                                     string.Format("Unexpected header read from file.  Id read={0}/Expected={1}",
                                      StreamHdr.StreamId.ToString(), hdr.dwStreamId.ToString()),
                                      MELRADEXBase.EventSeverity.Error,
                                      MELRADEXEvents.IO, "");
            }

            // Unprocessed streams have their data skipped by Seek, which also advances
            // m_CurFilePosition by their size; the loop then takes the next header.
            if (!StreamHdr.ProcessStream)
            {
              //skip stream contents
              Seek(StreamHdr.Size, SeekOrigin.Current);
              m_BytesLeftInStream = 0;
            }
          }
          while (!StreamHdr.ProcessStream);

          // Header bytes to emit: the fixed 20 bytes plus the name length held in the list entry,
          // plus 8 for a sparse block. Those 8 are not copied here; they are counted as header
          // after the data read.
          int headerSize = 20 + StreamHdr.StreamNameLength;

          if (StreamHdr.StreamId == StreamIds.BACKUP_SPARSE_BLOCK)
          {
            headerSize += 8;
          }

          // When the header and name do not fit in the remaining room, Read returns 0 with nothing
          // copied.
          if (BytesAvailableInBuffer < headerSize)
          {
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Buffer too small for header and name. Buffer size={0:n0}, offset={1:n0}, count={2:n0}",
                  buffer.Length, offset, count), true, true);
            }
            return BytesRead;
          }

          //copy header to buffer
          Marshal.StructureToPtr(StreamHdr.GetWin32StreamId(), pos, false);
          // The header written above comes from the list entry, not from the header just read, so
          // any id or name length that the scan rewrote is what the caller receives.
          pos += 20;
          BytesAvailableInBuffer -= 20;
          BytesRead = 20;

          // The new stream's data starts at offset 0.
          m_CurStreamPosn = 0;

          if (!string.IsNullOrEmpty(StreamHdr.StreamName))
          {
            // Copies StreamNameLength bytes of the name. Where the scan cleared that length, the
            // name text is still set but zero bytes are copied.
            WinAPIs.MoveMemory(pos, StreamHdr.StreamName, StreamHdr.StreamNameLength);

            pos += StreamHdr.StreamNameLength;
            BytesAvailableInBuffer -= StreamHdr.StreamNameLength;
            BytesRead += StreamHdr.StreamNameLength;
          }

          // The remaining count is the full stream size, which for a sparse block includes its
          // 8-byte offset.
          m_BytesLeftInStream = StreamHdr.Size;
          m_HeaderBytesInBuffer = BytesRead;
        }

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BytesLeftInStream={0:n0}, NumberOfBytesToRead={1:n0}, BytesAvailableInBuffer={2:n0}",
                                m_BytesLeftInStream, BytesToRead, BytesAvailableInBuffer), true, true);
        }

        // Data is read only when the stream has bytes left, the caller asked for some, and the
        // buffer has room; a zero-size stream returns just its header.
        if ((m_BytesLeftInStream != 0) && (BytesToRead != 0) && ((BytesAvailableInBuffer != 0)))
        {


          // Example: count 65,536 into a 65,536-byte array at offset 0, after a 34-byte header (20
          // + 14 name bytes), with 100,000 data bytes left. The room is 65,502, so 65,502 data
          // bytes are read and Read returns 65,536, of which 34 are header bytes.
          if (BytesToRead > m_BytesLeftInStream)
          {
            BytesToRead = (int)m_BytesLeftInStream;
          }

          if (BytesToRead > BytesAvailableInBuffer)
          {
            BytesToRead = BytesAvailableInBuffer;
          }

          int wi1 = 0;

          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Calling BackupRead to read {0:n0} bytes.",
                                   BytesToRead), true, true);
          }

          // BackupRead continues in the same context the header was read with; a failure throws
          // with the error code negated.
          if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle, pos, BytesToRead, ref wi1,
                                    false, m_BackupSecurity, ref m_BackupReadContext))
          {
            var lerr = Marshal.GetLastWin32Error();
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Error=0x{0:x} {1}",
                                      lerr,
                                      SPIBaseW.DecodeAPIError(LastError)), true, true);
            }

            throw new MELRADEXException(cMELRADEX, null, lerr < 0 ? lerr : 0 - lerr, string.Format("Error on BackupRead:{0}.", lerr),
                MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");
          }

          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead read {0:n0} bytes.", wi1), true, true);
          }

          BytesRead += wi1;
          m_BytesLeftInStream -= wi1;
          BytesAvailableInBuffer -= wi1;
        }

        // Positions advance by data bytes only; the header bytes in this buffer are subtracted
        // first.
        m_CurFilePosition += (BytesRead - m_HeaderBytesInBuffer);
        m_CurStreamPosn += (BytesRead - m_HeaderBytesInBuffer);

        if ((StreamHdr != null) && (StreamHdr.StreamId == StreamIds.BACKUP_SPARSE_BLOCK))
        {
          // For a sparse block whose header is in this buffer, the 8 offset bytes are added to the
          // reported header count only after the positions were updated, so the positions still
          // include them.
          if (m_HeaderBytesInBuffer != 0)
          {
            m_HeaderBytesInBuffer += 8;
          }
        }
        //copy buffer to UMB
        Marshal.Copy(MarshalledBuffer, buffer, offset, BytesRead);
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        // The staging buffer is freed on every path, including the early returns inside the header
        // loop.
        if (MarshalledBuffer != IntPtr.Zero)
        {
          g_cBaseW.SPI_MemoryFree(ref MarshalledBuffer);
        }

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Exiting Read having read {0:n0} bytes, EndOfStream={1}, m_BytesLeftInStream={2:n0}" + Environment.NewLine +
                                       "m_HeaderBytesInBuffer={3:n0}, m_CurFilePosition={4:n0}, m_CurStreamPosn={5:n0}",
                                        BytesRead, EndOfStream, m_BytesLeftInStream, m_HeaderBytesInBuffer, m_CurFilePosition, m_CurStreamPosn), true, true);
        }

        // Early returns inside the try hand back BytesRead as it was evaluated there; this
        // assignment only matters for the normal path.
        RetVal = BytesRead;
        cMELRADEX.MELRADEXExit(wi);
      }


      return RetVal;
    }

    //...............................................................
    public override long Seek(long offset, SeekOrigin origin)
    {
      // Moves by data bytes across stream boundaries. BackupSeek moves only within the current
      // stream's data, so when it stops short, the next header is read and the rest of the move
      // continues in that stream. Backward moves and moves to 0 restart the sequence and seek
      // forward from the start.
      long retVal = 0;
      int wi = 0;
      long BytesToSeek = 0;
      long OriginOffset = 0;

      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".Seek");

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Reposition input file to offset={0:n0}, current position={1:n0}, origin={2}",
                                               offset, Position, origin), true, true);
        }

        if (origin == SeekOrigin.End)
        {
          throw new NotSupportedException("SeekOrigin.End is not supported.");
        }

        //optimized processing for file start
        if ((offset == 0) && (origin == SeekOrigin.Begin))
        {
          // A seek to 0 from Begin only rewinds. No header is read, so the index stays -1 and the
          // next Read or Seek reads the first header.
          if (!RepositionToStart())
          {
            throw new MELRADEXException(cMELRADEX, null, 0,
                                   MELRADEX_Msg(5003),
                                   MELRADEXBase.EventSeverity.Error, MELRADEXEvents.Stream, "");
          }

          retVal = 0;
          return retVal;
        }

        BytesToSeek = offset;

        //calculate target offset
        if (origin == SeekOrigin.Begin)
        {
          // OriginOffset is the absolute data position to reach, and BytesToSeek is the distance
          // from the current position.
          OriginOffset = offset;
          BytesToSeek -= m_CurFilePosition;    //note this can be negative
        }
        else
        {
          OriginOffset = m_CurFilePosition + offset;
        }

        // A zero move returns without touching the context.
        if (BytesToSeek == 0)
        {
          retVal = m_CurFilePosition;
          return retVal;
        }

        if (BytesToSeek < 0)
        {
          // Example: at position 1,000, Seek(300, Begin) gives BytesToSeek −700, so the sequence
          // is restarted and BytesToSeek becomes 300, the distance from 0. A negative Current
          // offset takes the same path.
          BytesToSeek = OriginOffset;

          //need to move to start

          if (!RepositionToStart())
          {
            throw new MELRADEXException(cMELRADEX, null, 0,
                                   MELRADEX_Msg(5003),
                                   MELRADEXBase.EventSeverity.Error, MELRADEXEvents.Stream, "");
          }


        }

        int wi1 = 0;
        int wi2 = 0;
        long BytesMoved = 0;
        int iRetryCount = 0;
        bool retry = false;
        // With no header read yet, the first header is read here, so the seek moves through that
        // stream's data and its size becomes the remaining count.
        if (m_CurrentHeaderIndex == -1)
        {
          WinAPIs.WIN32_STREAM_ID h = new WinAPIs.WIN32_STREAM_ID();
          string n = string.Empty;
          int t = 0;
          wi2 = (int)GetNextStreamHeader(ref t, ref h, ref n);
          if (wi2 != 0)
          {
            throw new MELRADEXException(cMELRADEX, null, (wi2 < 0 ? wi2 : 0 - wi2), MELRADEX_Msg(5001),
                                       MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");

          }
          m_CurrentHeaderIndex++;
          m_BytesLeftInStream = h.Size;
        }
        do
        {
          retry = false;

          int wi3 = 0;
          int wi4 = 0;
          // The 64-bit move is split into two 32-bit halves; wi4 and wi3 go in as BackupSeek's low
          // and high counts, and the bytes actually moved come back in wi1 (low) and wi2 (high).
          MELRADEXBase.MELRADEX_LongToIntegers(ref wi3, ref wi4, BytesToSeek);
          // A false result counts as an error only when the low moved count is 0. A false result
          // with bytes moved means the stream ended before the target, which is handled below.
          if (!ElvaVo.WinAPIs.BackupSeek(m_FileHandle, wi4, wi3, ref wi1, ref wi2, ref m_BackupReadContext) && wi1 == 0)
          {
            var lerr = Marshal.GetLastWin32Error();
            string msg = string.Format("Error during BackupSeek for repositioning to offset={2}, BytesToSeek={3}. error=0x{0:x} {1}",
                lerr, SPIBaseW.DecodeAPIError(lerr), offset, BytesToSeek);

            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(msg, true, true);
            }

            // Error 32 and ERROR_IO_PENDING are retried up to 10 times, 500 ms apart, with the
            // same BytesToSeek; other errors, or an eleventh failure, throw.
            if ((lerr == 32) || (lerr == ElvaVo.WinAPIs.ERROR_IO_PENDING))
            {
              if (iRetryCount < 10)
              {
                Thread.Sleep(500);
                iRetryCount++;
                retry = true;
                continue;
              }
            }

            throw new MELRADEXException(cMELRADEX, null, lerr < 0 ? lerr : 0 - lerr, msg,
            MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");
          }

          // BytesMoved is the part of the move done within the current stream.
          BytesMoved = MELRADEXBase.MELRADEX_IntegersToLong(wi2, wi1);
          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("File repositioned to offset={0:n0}", BytesMoved), true, true);
          }

          if ((BytesMoved + m_CurFilePosition) < OriginOffset)
          {
            //reached the end of the current stream, continue with the next one
            WinAPIs.WIN32_STREAM_ID h = new WinAPIs.WIN32_STREAM_ID();
            string n = "";
            int t = 0;

            var wi5 = GetNextStreamHeader(ref t, ref h, ref n);
            if (wi5 != 0)
            {
              throw new MELRADEXException(cMELRADEX, null, ((int)wi5 < 0 ? (int)wi5 : (0 - (int)wi5)),
                                     string.Format(MELRADEX_Msg(5004) + MELRADEX_Msg(883), wi5),
                                     MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");

            }


            // Example: at position 0 with stream sizes 100 and 500, Seek(250, Current) first moves
            // 100. Since 100 < 250, the next header is read, BytesToSeek becomes 250 − 0 − 100 =
            // 150 and the position becomes 100. The second pass moves 150, ending at position 250,
            // offset 150 in the second stream.
            BytesToSeek = OriginOffset - m_CurFilePosition - BytesMoved;


            m_CurrentHeaderIndex++;
            // The file position advances here and the stream position restarts for the new stream,
            // because the loop may exit on the next pass with a further move. Those last bytes are
            // added after the loop.
            m_CurFilePosition += BytesMoved;
            m_CurStreamPosn = 0;
            m_BytesLeftInStream = h.Size;
            retry = true;
          }
        }
        while (retry);

        m_CurFilePosition += BytesMoved;
        m_CurStreamPosn += BytesMoved;
        // m_BytesLeftInStream drops by the same amount, so Read's data limit stays in step with
        // Seek.
        m_BytesLeftInStream -= BytesMoved;
        // The return value is the new absolute position. The Position setter stores this return
        // value as the new position.
        retVal = m_CurFilePosition;
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        cMELRADEX.MELRADEXExit(wi);
      }

      return retVal;

    }

    //.............................................
    public override void SetLength(long value)
    {
      // Only changes the length reported by Length and EOF; nothing is written to the file, and
      // the next scan overwrites the value.
      m_FileSize = value;
    }

    //.......................................................
    public override void Write(byte[] buffer, int offset, int count)
    {
      // Passes each buffer to BackupWrite in the order given, so callers supply a backup sequence
      // in the order Read produces it: each WIN32_STREAM_ID with its name, followed by that
      // stream's data. A count of 0 returns without a call.
      int wi = 0;

      int BytesWritten = 0;

      IntPtr MarshalledBuffer = IntPtr.Zero;


      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".Write");

        if (count == 0)
        {
          return;
        }

        // The bytes are staged in unmanaged memory that is allocated on each call and freed in
        // finally.
        MarshalledBuffer = g_cBaseW.SPI_MemoryAllocate(count);
        Marshal.Copy(buffer, offset, MarshalledBuffer, count);

        // Security data is processed when any of restore, copy or archive security is set.
        if (!ElvaVo.WinAPIs.BackupWrite(m_FileHandle, MarshalledBuffer, count,
                                  ref BytesWritten, false,
                                  m_RestoreSecurity || m_CopySecurity || m_ArchSecurity,
                                  ref m_BackupWriteContext))
        {
          var lerr = Marshal.GetLastWin32Error();
          throw new MELRADEXException(cMELRADEX, null, lerr < 0 ? lerr : 0 - lerr, string.Format("BackupWrite error=0x{0:x}", lerr),
                MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");

        }

      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        if (MarshalledBuffer != IntPtr.Zero)
        {
          g_cBaseW.SPI_MemoryFree(ref MarshalledBuffer);
        }

        cMELRADEX.MELRADEXExit(wi);
      }
    }

    //........................................
    private WinAPIs.APIErrors GetNextStreamHeader(ref int NumBytesRead,
                                           ref WinAPIs.WIN32_STREAM_ID StreamHeader,
                                           ref string StreamName)
    {

      // Reads one stream header and its name from the current read context, which must sit at a
      // header boundary. Win32 failures are returned as APIErrors, not thrown, so each caller
      // decides whether to retry. NumBytesRead is 0 at the end of the sequence; otherwise it is
      // nonzero, holding the header bytes, or the name bytes when there is a name, and callers
      // test it only against 0.
      WinAPIs.APIErrors retVal = 0;
      int wi = 0;
      IntPtr lpCompletionContext = IntPtr.Zero;
      int AllocSize = 2048;   //StreamHeader (WIN32_STREAM_ID) and StreamName
      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".GetNextStreamHeader");

        lpCompletionContext = g_cBaseW.SPI_MemoryAllocate(AllocSize);

        m_NumIOs++;

        // Outputs are reset first, so an end-of-sequence or failure return leaves an empty header
        // and name.
        StreamHeader = new WinAPIs.WIN32_STREAM_ID();
        StreamName = string.Empty;
        int retries = 0;
        bool tryAgain = false;
        // Only the fixed 20 bytes of WIN32_STREAM_ID are read first; the name is read separately
        // once its size is known.
        int expectedSize = 20;
        IntPtr position = lpCompletionContext;
        NumBytesRead = 0;
        do
        {
          int ln = 0;
          tryAgain = false;
          if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle,
                                    position,
                                    expectedSize,
                                    ref ln,
                                    false,
                                    m_BackupSecurity,
                                    ref m_BackupReadContext))
          {
            var lerr = Marshal.GetLastWin32Error();
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Error=0x{0:x} {1}",
                                    lerr,
                                    SPIBaseW.DecodeAPIError(lerr)), true, true);
            }

            // The Win32 code is returned unchanged; callers compare it with APIErrors values or
            // plain numbers.
            retVal = (WinAPIs.APIErrors)lerr;
            return retVal;
          }

          NumBytesRead += ln;

          // A short read of a started header is retried for the remaining bytes. No bytes at all
          // marks the end of the backup sequence and is not retried.
          if ((ln < expectedSize) && (NumBytesRead != 0))
          {
            //bug in shadow copy,sometimes doesn't read the entire header
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Backup read did not read entire header.  Only read {0}. TotalBytesRead={1}",
                                                   ln, NumBytesRead), true, true);
            }

            if (retries < 10)
            {
              Thread.Sleep(500);
              // Example: a first read of 12 bytes leaves expectedSize at 8 and moves position 12
              // bytes on, so the retry fills the rest of the same structure.
              expectedSize -= ln;
              position += ln;
              retries++;
              tryAgain = true;
            }
            else
            {
              throw new MELRADEXException(cMELRADEX, null, 0, "Incomplete stream header read.",
                MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");
            }
          }
        }
        while (tryAgain);

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead read {0:n0} bytes.", NumBytesRead), true, true);
        }

        if (NumBytesRead == 0)
        {
          retVal = 0;       //success, no more headers to read
          return retVal;
        }

        StreamHeader = (WinAPIs.WIN32_STREAM_ID)Marshal.PtrToStructure(lpCompletionContext, typeof(WinAPIs.WIN32_STREAM_ID));

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("m_StreamHdr: dwStreamId={0}, dwStreamAttributes={1} (0x{1:x}), Size={2:n0} (0x{2:x}), dwStreamNameSize={3:n0} (0x{3:x})",
                                              StreamHeader.dwStreamId.ToString(), StreamHeader.dwStreamAttributes, StreamHeader.Size,
                                              StreamHeader.dwStreamNameSize), true, true);
        }

        if (StreamHeader.dwStreamNameSize != 0)
        {
          if (AllocSize < StreamHeader.dwStreamNameSize)
          {
            g_cBaseW.SPI_MemoryFree(ref lpCompletionContext);
            // The 2048-byte buffer is reused for the name. A larger name gets a fresh buffer of
            // (size + 2) * 2 bytes, so a 3,000-byte name gets 6,004.
            lpCompletionContext = g_cBaseW.SPI_MemoryAllocate((StreamHeader.dwStreamNameSize + 2) * 2);
          }

          m_NumIOs++;

          if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle,
                                    lpCompletionContext,
                                    StreamHeader.dwStreamNameSize,
                                    ref NumBytesRead,
                                    false,
                                    m_BackupSecurity,
                                    ref m_BackupReadContext))
          {
            // Name read failures are returned the same way, without logging.
            retVal = (WinAPIs.APIErrors)Marshal.GetLastWin32Error();
            return retVal;
          }

          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead read {0:n0} bytes.", NumBytesRead), true, true);
          }

          // A short name read returns ErrorInvalidData instead of being retried as the header read
          // is.
          if (NumBytesRead != StreamHeader.dwStreamNameSize)
          {
            retVal = WinAPIs.APIErrors.ErrorInvalidData;
            return retVal;
          }

          // dwStreamNameSize counts bytes of UTF-16 text, so the character count is half of it; a
          // 14-byte name gives 7 characters.
          StreamName = Marshal.PtrToStringUni(lpCompletionContext,
                                              Convert.ToInt32(StreamHeader.dwStreamNameSize) / 2);

          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Stream name = {0}", StreamName), true, true);
          }
        }

        retVal = 0;
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        if (lpCompletionContext != IntPtr.Zero)
        {
          g_cBaseW.SPI_MemoryFree(ref lpCompletionContext);
        }

        cMELRADEX.MELRADEXExit(wi);
      }

      return retVal;

    }

    //...............................................
    private void GetStreamHeaders()
    {
      // Walks the whole backup sequence once: it reads each header, records and classifies it,
      // seeks past its data, and finally rewinds. Errors 50 or 58 end the walk early and keep the
      // headers found so far. The finally block always sets the index back to -1, so the next Read
      // starts by reading the first header.
      int wi = 0;
      int NumBytesRead = 0;
      IntPtr lpCompletionContext = IntPtr.Zero;
      int AllocSize = 8;  //holds the 64-bit offset that follows a sparse block header

      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".GetStreamHeaders");

        lpCompletionContext = g_cBaseW.SPI_MemoryAllocate(AllocSize);

        m_FileSize = 0;

        int errorCount = 0;
        for (; ; )
        {

          m_NumIOs++;

          WinAPIs.WIN32_STREAM_ID streamHeader = new WinAPIs.WIN32_STREAM_ID();
          string streamName = "";
          // Taken before the header read: this is the data-only position where the stream's data
          // begins, which RepositionToStream later seeks to.
          long posn = this.Position;

          m_LastError = (int)GetNextStreamHeader(ref NumBytesRead, ref streamHeader, ref streamName);
          if (m_LastError != 0)
          {
            // Error 32 is retried by reading the header again, with no wait. errorCount is not
            // reset between headers, so the 10 retries cover the whole scan.
            if ((m_LastError == 32) && (errorCount < 10))
            {
              errorCount++;
              continue;
            }
            else if ((m_LastError == 50) ||
                      (m_LastError == 58))
            {
              //most likely not an ntfs volume, do regular read
              break;
            }

            throw new MELRADEXException(cMELRADEX, null, LastError < 0 ? LastError : 0 - LastError, MELRADEX_Msg(5001),
                               MELRADEXBase.EventSeverity.Error, MELRADEXEvents.IO, "");
          }

          if (NumBytesRead == 0)
          {
            //SUCCESS - with nothing to read
            break;
          }

          FileStreamHeader hdr = new FileStreamHeader(streamHeader);

          hdr.StreamName = streamName;
          hdr.StreamOffset = posn;

          m_StreamHdrs.Add(hdr);

          // The index and remaining count are set for the new entry before the Seek at the end of
          // the loop, so Seek treats the header as already read and only moves through the data.
          m_CurrentHeaderIndex = m_StreamHdrs.Count - 1;
          m_CurStreamPosn = 0;
          m_BytesLeftInStream = hdr.Size;

          bool stopReading = false;

          switch (hdr.StreamId)
          {
            case StreamIds.BACKUP_DATA:
              {
                // Main data is always emitted and marked as the data stream.
                hdr.StreamDescription = "BACKUP_DATA";
                hdr.IsDataStream = true;
                hdr.ProcessStream = true;
                break;
              }
            case StreamIds.BACKUP_EA_DATA:
              {
                // EA streams are flagged through EAStreamFound but never emitted.
                m_EAStreamFound = true;
                hdr.StreamDescription = "BACKUP_EA_DATA";
                hdr.ProcessStream = false;
                break;
              }
            case StreamIds.BACKUP_SECURITY_DATA:
              {
                m_HasNonDataStreams = true;
                hdr.StreamDescription = "Security Stream";
                // Security data is emitted when copying or backing up security, except while
                // comparing with restore security.
                if (!m_CopySecurity && !m_BackupSecurity)
                {
                  hdr.ProcessStream = false;
                }
                else if (m_Comparing && m_RestoreSecurity)
                {
                  //don't compare security
                  hdr.ProcessStream = false;
                }
                else
                {
                  hdr.ProcessStream = true;
                }
                break;
              }
            case StreamIds.BACKUP_ALTERNATE_DATA:
              {
                hdr.StreamDescription = "BACKUP_ALTERNATE_DATA";
                hdr.ProcessStream = true;

                // In a restore copy, two named streams are skipped and their name length is
                // cleared.
                if (m_IsRestoreCopy)
                {
                  if (streamName == ":~MELRADEXSecur:$DATA")
                  {
                    //clear the name length so that the security is not applied to output (if it exists)
                    hdr.StreamNameLength = 0;
                    hdr.ProcessStream = false;
                    hdr.StreamDescription = "Security Data skipped for restore copy";
                  }
                  else if (streamName == ":~MELRADEXCr:$DATA")
                  {
                    hdr.ProcessStream = false;
                    hdr.StreamNameLength = 0;
                    hdr.StreamDescription = "MELRADEX Archive Dates stream skipped for restore copy";
                  }
                }

                // When comparing with restore security, some named alternate streams are
                // relabelled: one becomes a security stream and one an object id stream, both with
                // empty names, so Read emits them under those ids. Two more are skipped, and one
                // is kept with its name length cleared. If this also runs for a restore copy, its
                // settings are applied last and win.
                if (m_Comparing && m_RestoreSecurity)
                {
                  if (streamName == ":~MELRADEXSecur:$DATA")
                  {
                    hdr.StreamId = StreamIds.BACKUP_SECURITY_DATA;
                    hdr.StreamName = string.Empty;
                    hdr.StreamNameLength = 0;
                    hdr.StreamAttributes |= StreamAttributes.STREAM_CONTAINS_SECURITY;
                    hdr.StreamDescription = "Security Data to Restore";
                  }
                  else if (streamName == ":~MELRADEXObjId:$DATA")
                  {
                    hdr.StreamId = StreamIds.BACKUP_OBJECT_ID;
                    hdr.StreamName = string.Empty;
                    hdr.StreamNameLength = 0;
                    hdr.StreamDescription = "Object Id to Restore";
                  }
                  else if (streamName == ":KAVICHS")
                  {
                    hdr.ProcessStream = false;
                    hdr.StreamDescription = "KAVICHS Virus Check";
                  }
                  else if (streamName == ":Zone.Identifier:$DATA")
                  {
                    hdr.ProcessStream = false;
                    hdr.StreamDescription = "Security Zone";
                  }
                  else if (streamName == ":~MELRADEXCr:$DATA")
                  {
                    hdr.ProcessStream = true;
                    hdr.StreamNameLength = 0;
                    hdr.StreamDescription = "MELRADEX Archive Dates stream";
                  }
                }

                break;
              }

            case StreamIds.BACKUP_LINK:
              {
                hdr.StreamDescription = "BACKUP_LINK";
                m_HasNonDataStreams = true;
                hdr.ProcessStream = true;
                break;
              }
            case StreamIds.BACKUP_PROPERTY_DATA:
              {
                m_HasNonDataStreams = true;
                hdr.ProcessStream = true;
                hdr.StreamDescription = "BACKUP_PROPERTY_DATA";
                break;
              }
            case StreamIds.BACKUP_OBJECT_ID:
              {
                // Object ids are emitted only when comparing or backing up security, and they
                // count as non-data only when emitted.
                hdr.ProcessStream = m_Comparing || m_BackupSecurity;
                if (hdr.ProcessStream)
                {
                  m_HasNonDataStreams = true;
                }

                hdr.StreamDescription = "BACKUP_OBJECT_ID";
                break;
              }
            case StreamIds.BACKUP_REPARSE_DATA:
              {
                if (m_CopyReparseStream)
                {
                  m_HasNonDataStreams = true;
                  hdr.ProcessStream = true;
                  hdr.StreamDescription = "BACKUP_REPARSE_DATA";
                }
                else
                {
                  m_ReparsePointFound = true;
                  hdr.StreamDescription = "BACKUP_REPARSE_DATA to be read via file filter";
                  hdr.ProcessStream = false;

                }

                break;
              }
            case StreamIds.BACKUP_SPARSE_BLOCK:
              {
                m_HasNonDataStreams = true;
                hdr.ProcessStream = true;
                hdr.StreamDescription = "BACKUP_SPARSE_BLOCK";

                //this is followed by a 64-bit file offset.  call BackupRead() to read the offset
                bool bRetVal = WinAPIs.BackupRead(m_FileHandle, lpCompletionContext, 8, ref NumBytesRead,
                                  false, m_BackupSecurity, ref m_BackupReadContext);

                if (!bRetVal)
                {
                  var lerr = Marshal.GetLastWin32Error();
                  if (cMELRADEX.cMELRADEXLog.LogIsActive)
                  {
                    cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Error=0x{0:x} {1}",
                                           lerr,
                                           SPIBaseW.DecodeAPIError(LastError)), true, true);
                  }
                }

                // StreamOffset is overwritten with the value read, so for sparse blocks it holds
                // that offset instead of the data position captured before the header.
                Int64 bytesToSeek = System.Runtime.InteropServices.Marshal.ReadInt64(lpCompletionContext, 0);
                hdr.StreamOffset = bytesToSeek;

                // A failed or empty offset read ends the scan; the entry stays in the list, but
                // its size is not added to Length.
                if (!bRetVal || (NumBytesRead == 0))
                {
                  stopReading = true;
                }

                break;
              }
            case StreamIds.BACKUP_TXFS_DATA:
              {
                // Transactional data is never emitted and does not count as non-data.
                hdr.StreamDescription = "BACKUP_TXFS_DATA";
                hdr.ProcessStream = false;
                break;
              }
            default:
              {
                // Unknown ids are emitted unchanged and count as non-data.
                m_HasNonDataStreams = true;
                hdr.StreamDescription = string.Format("{0} (Unknown stream id)", hdr.StreamId.ToString());
                hdr.ProcessStream = true;
                break;
              }
          }

          if (stopReading)
          {
            break;
          }

          if (cMELRADEX.cMELRADEXLog.LogIsActive)
          {
            cMELRADEX.cMELRADEXLog.InsertMsg(hdr.ToString(), true, true);
          }

          // Every header reached adds its Size, processed or not; a sparse block's Size includes
          // its 8 offset bytes.
          m_FileSize += hdr.Size;

          m_NumIOs++;
          long SeekOffset = hdr.Size;

          if (hdr.StreamId == StreamIds.BACKUP_SPARSE_BLOCK)
          {
            // The 8 offset bytes were already consumed above, so only the rest of the stream is
            // skipped.
            SeekOffset -= 8;
          }

          // Zero-size streams need no seek; the next pass reads the following header directly.
          if (SeekOffset != 0)
          {
            Seek(SeekOffset, SeekOrigin.Current);
          }
        }

        // Setting Position to 0 takes Seek's rewind path, ending the context and moving the file
        // pointer back to 0 for Read.
        Position = 0;

        // An uncopied reparse point reports zero streams and error 50 through LastError, whatever
        // else the list holds.
        if (m_ReparsePointFound)
        {
          _NumberOfStreams = 0;
          m_LastError = 50;
        }
        else
        {
          // Counts only the entries that Read will emit.
          _NumberOfStreams = m_StreamHdrs.Where(hdr => hdr.ProcessStream).Count();
        }

        if (cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("NumberOfStreams={0:n0}, HasNonDataStreams={1}, ReparsePointFound={2}",
                                 _NumberOfStreams, m_HasNonDataStreams, m_ReparsePointFound), true, true);
        }
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        if (lpCompletionContext != IntPtr.Zero)
        {
          g_cBaseW.SPI_MemoryFree(ref lpCompletionContext);
        }

        m_CurrentHeaderIndex = -1;

        cMELRADEX.MELRADEXExit(wi);
      }
    }

    //.............................................
    protected override void Dispose(bool disposing)
    {
      // Ends any open read or write context with an abort call and empties the header list. The
      // file handle is only dropped, not closed, so whoever owns it must close it.
      if (disposing)
      {
        int wi = 0;
        try
        {
          wi = cMELRADEX.MELRADEXEnter(ModuleName + ".Dispose");

          if (m_BackupReadContext != IntPtr.Zero)
          {
            int wi1 = 0;

            if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle, IntPtr.Zero, 0, ref wi1, true, m_BackupSecurity, ref m_BackupReadContext))
            {
              var lerr = Marshal.GetLastWin32Error();
              if (cMELRADEX.cMELRADEXLog.LogIsActive)
              {
                cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Release Error=0x{0:x} {1}",
                                                     lerr,
                                                     SPIBaseW.DecodeAPIError(lerr)), true, true);
              }
            }
          }

          if (m_BackupWriteContext != IntPtr.Zero)
          {
            int wi1 = 0;

            ElvaVo.WinAPIs.BackupWrite(m_FileHandle, IntPtr.Zero, 0, ref wi1, true, m_RestoreSecurity,
                ref m_BackupWriteContext);
          }

          if (m_StreamHdrs != null)
          {
            m_StreamHdrs.Clear();
            m_StreamHdrs = null;
          }

          m_FileHandle = null;
        }
        catch (Exception xe)
        {
          MELRADEX_AssertErrAttach(xe);
          throw;
        }
        finally
        {
          cMELRADEX.MELRADEXExit(wi);
        }
      }

      base.Dispose(disposing);
    }

    //..............................
    private bool RepositionToStart()
    {
      // Returns to the very start of the backup sequence: the read context is ended, the file
      // pointer is set to 0 and all counters are cleared, so the next BackupRead opens a new
      // context at the first header. Returns false only when SetFilePointerEx fails with a nonzero
      // error.
      bool retVal = false;
      int wi = 0;

      retVal = false;
      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".RepostionToStart");

        if (m_BackupReadContext != IntPtr.Zero)
        {
          int wi1 = 0;

          if (!ElvaVo.WinAPIs.BackupRead(m_FileHandle, IntPtr.Zero, 0, ref wi1, true, m_BackupSecurity, ref m_BackupReadContext))
          {
            var lerr = Marshal.GetLastWin32Error();
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("BackupRead Release Error=0x{0:x} {1}",
                                                   lerr,
                                                   SPIBaseW.DecodeAPIError(lerr)), true, true);
            }
          }

          m_BackupReadContext = IntPtr.Zero;
        }

        long posn = 0;
        // The last error is cleared first, so a false SetFilePointerEx with error 0 is still taken
        // as success.
        WinAPIs.SetLastError(0);
        if (!WinAPIs.SetFilePointerEx(m_FileHandle, 0, ref posn, SeekOrigin.Begin))
        {
          var lerr = Marshal.GetLastWin32Error();
          if (lerr != 0)
          {
            if (cMELRADEX.cMELRADEXLog.LogIsActive)
            {
              cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("SetFilePointerEx error=0x{0:x} {1}",
                                     lerr,
                                     SPIBaseW.DecodeAPIError(LastError)), true, true);
            }

            return retVal;
          }
        }

        // The counters are cleared only after the file pointer has moved, so a failed rewind
        // leaves them as they were.
        m_CurFilePosition = 0;
        m_CurStreamPosn = 0;
        m_BytesLeftInStream = 0;
        m_CurrentHeaderIndex = -1;
        retVal = true;
      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        cMELRADEX.MELRADEXExit(wi);
      }
      return retVal;
    }

    //.....................................................
    public void SkipToNextStream()
    {
      int wi = 0;
      long OffsetToSkip = 0;


      try
      {
        wi = cMELRADEX.MELRADEXEnter(ModuleName + ".SkipToNextStream");

        // Before any header, it skips the first stream's whole size. When the current stream is
        // used up, it skips the next entry's size, which needs another entry in the list.
        // Otherwise it skips what is left of the current stream; for example, size 500 at stream
        // position 120 gives a 380-byte seek.
        if (m_CurrentHeaderIndex == -1)
        {
          OffsetToSkip = m_StreamHdrs[0].Size;
        }
        else if (EndOfStream)
        {
          OffsetToSkip = m_StreamHdrs[m_CurrentHeaderIndex + 1].Size;
        }
        else
        {
          OffsetToSkip = m_StreamHdrs[m_CurrentHeaderIndex].Size - m_CurStreamPosn;
        }

        Seek(OffsetToSkip, SeekOrigin.Current);

      }
      catch (Exception xe)
      {
        MELRADEX_AssertErrAttach(xe);
        throw;
      }
      finally
      {
        cMELRADEX.MELRADEXExit(wi);
      }
    }


  }
}
