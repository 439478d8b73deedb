/*
 * Passes every stream operation through to a wrapped stream while counting the bytes that go
 * through it. Reads add to a running total that BytesReadFromStream exposes and may be logged.
 * Writes are reported to the shared SPIThrottle counters together with the job id, task id and
 * machine name given at construction. The log and error objects come from the static
 * MELRADEXBaseSource.cMELRADEX, which must already be set when an instance is created.
 */
using System;
using System.IO;
using System.Linq;
using LandaRia;
using ElvaVo;
using System.Text;
using ZendaTec;

namespace JalviLia
{

   public class CountingStream : Stream
   {
      readonly CountingEncoderBindingElement bindingElement;
      readonly Stream innerStream;
      Guid m_JobId;
      Guid m_TaskId;
      String m_MachineName;
      /// <summary>
      /// Total bytes returned by Read since construction; Seek and Position changes do not reset
      /// it.
      /// </summary>
      private int _BytesReadFromStream;

      public CountingStream(CountingEncoderBindingElement bindingElement,
                                       Stream innerStream, 
                                       Guid JobId, 
                                       Guid TaskId, 
                                       String MachineName)
      {
         this.bindingElement = bindingElement;
         this.innerStream = innerStream;

         m_JobId = JobId;
         m_TaskId = TaskId;
         m_MachineName = MachineName;

         // Logging here and in Read needs both an active log and the bkgrndthrottle bit set in the
         // detail level.
         if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive && (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (Int32)MELRADEXEnums.LogDetailLevels.bkgrndthrottle) != 0)
            MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Created CountingStream. JobId={0}, TaskId={1}, MachineName={2}, EndpointAddress={3}", JobId.ToString(), TaskId.ToString(), MachineName, bindingElement.EndpointAddress));
      }

      public int BytesReadFromStream { get { return _BytesReadFromStream; } }

      public override bool CanRead
      {
         get
         {
            return innerStream.CanRead;
         }
      }

      public override bool CanSeek
      {
         get
         {
            return innerStream.CanSeek;
         }
      }

      public override bool CanWrite
      {
         get
         {
            return innerStream.CanWrite;
         }
      }

      public override void Close()
      {
         innerStream.Close();
      }

      public override void Flush()
      {
         innerStream.Flush();
      }

      public override long Length
      {
         get
         {
            return innerStream.Length;
         }
      }

      public override long Position
      {
         get
         {
            return innerStream.Position;
         }
         set
         {
            innerStream.Position = value;
         }
      }

      public override int Read(byte[] buffer, int offset, int count)
      {
         // The inner read runs outside the try, so its exceptions reach the caller; only the
         // counting and logging after it are guarded. At end of stream bytesRead is 0 and the
         // total stays the same.
         int bytesRead = innerStream.Read(buffer, offset, count);
         try
         {
            // checked makes a sum past int.MaxValue throw instead of wrapping; the catch below
            // reports it, the total keeps its old value and the read still returns its bytes. For
            // example, a total of 2,147,483,000 plus a 1,000-byte read throws.
            this._BytesReadFromStream = checked(this._BytesReadFromStream + bytesRead);
            // Buffer Size is the whole array length rather than count: reading 100 bytes into an
            // 8,192-byte array logs 8,192.
            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive  && (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel & (Int32)MELRADEXEnums.LogDetailLevels.bkgrndthrottle) != 0)
               MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ReadMessage Stream Bytes={0:n0}, Total Reads={1:n0}, Total Read Bytes={2:n0}, Buffer Size={3:n0}", 
                                    bytesRead, this.BytesReadFromStream, MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount(this.BytesReadFromStream),
                                    buffer.Count()));
         }
         catch (Exception e)
         {
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(LandaRia.xMELRADEX_ErrorDescs.MELRADEX_Internal_Error, "", false, -1, false, MELRADEXBase.EventSeverity.esError, MELRADEXBase.EventCategory.ecInternalError, e);
         }


         return bytesRead;
      }

      public override long Seek(long offset, SeekOrigin origin)
      {
         return innerStream.Seek(offset, origin);
      }

      public override void SetLength(long value)
      {
         innerStream.SetLength(value);
      }

      public override void Write(byte[] buffer, int offset, int count)
      {
         StringBuilder LogMsg = null;
         // We make a copy of the detail level here so that we use the same statistics
         // detail level for the entire message. This allows the user to change the detail level
         // while statistics are being gathered on a long message and the trace will reflect
         // the same level of detail for the entire message
         MELRADEXEnums.LogDetailLevels DetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
         // When logging is off LogMsg stays null and the counters receive null for it.
         if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
            LogMsg = new StringBuilder(1024);
         // If the inner write throws, the exception reaches the caller and no counters are
         // updated.
         innerStream.Write(buffer, offset, count);
         // Catch exceptions from the counters so that a successful write
         // does not pass an exception back to the caller.
         try
         {
            // The requested count is reported; the counters are skipped when no throttle instance
            // exists.
            if (SPIThrottle.cSPIThrottle != null)
               SPIThrottle.cSPIThrottle.IncrementWriteStreamCounters(this.m_JobId, this.m_TaskId, this.m_MachineName, count, DetailLevel, LogMsg);
         }
         catch (Exception e)
         {
            MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(LandaRia.xMELRADEX_ErrorDescs.MELRADEX_Internal_Error, "", false, -1, false, MELRADEXBase.EventSeverity.esError, MELRADEXBase.EventCategory.ecInternalError, e);
         }
      }
   }

}
