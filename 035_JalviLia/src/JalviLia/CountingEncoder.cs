using ElvaVo;
using LandaRia;
using System;
using System.ServiceModel.Channels;
using System.Text;
using System.IO;
using BufferManager = System.ServiceModel.Channels.BufferManager;

namespace JalviLia
{
    /// <summary>
    /// Count the traffic for each message that is written or read.
    /// </summary>
    /// <remarks>Used to count all WCF transfer traffic in user MELRADEXClient assemblies and also the SaveJob program.
    /// The MELRADEXThrottle creates these objects the way they serve their counting purpose.</remarks>
    public class CountingEncoder : MessageEncoder
    {
        // Stores the outer encoding's binding element
        private readonly CountingEncoderBindingElement m_BindingElement;
        // The encoder this encoder is wrapping
        MessageEncoder m_InnerEncoder;

        private static string HeaderNamespace = "MELRADEX";
        /// <summary>
        /// Switches LogTaskId to the binding's task only for the creation log line, then restores
        /// it. A service call already running on this thread keeps its own task id.
        /// </summary>
        public CountingEncoder(CountingEncoderBindingElement bindingElement, MessageEncoder innerEncoder)
        {
            // Save and restore possibly wrong LogTaskId if this is called within another WCF service context.
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
            MELRADEXBaseSource.cMELRADEX.LogTaskId = bindingElement.LogTaskId;

            // Both references are kept for the encoder's lifetime. Every read and write delegates
            // to m_InnerEncoder.
            this.m_BindingElement = bindingElement;
            this.m_InnerEncoder = innerEncoder;

            if ( MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Created CountingEncoder. EndpointAddress={0}, DetailLevel={1}, ContentType={2}, MediaType={3}",
                        this.m_BindingElement.EndpointAddress, (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel, this.m_InnerEncoder.ContentType, this.m_InnerEncoder.MediaType), true);

            // Reset original LogTaskId if this is being called within another WCF service call.
            MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
        }
        /// <summary>
        /// Pass through funtions to build the thin wrapper class of which we are actually intereste in the following 4 functions.
        /// </summary>
        public override string ContentType
        {
            // Content type, media type and message version come from the inner encoder, so
            // wrapping it does not change what goes over the wire.
            get { return m_InnerEncoder.ContentType; }
        }

        public override string MediaType
        {
            get { return m_InnerEncoder.MediaType; }
        }

        public override MessageVersion MessageVersion
        {
            get { return m_InnerEncoder.MessageVersion; }
        }

        public override Message ReadMessage(ArraySegment<byte> buffer, BufferManager bufferManager, string contentType)
        {
            // Save and restore possibly wrong LogTaskId if this is called within another WCF service context.
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            Message message = null;

            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                // The inner encoder decodes first. The statistics below then count the raw buffer
                // size, not the decoded message.
                message = this.m_InnerEncoder.ReadMessage(buffer, bufferManager, contentType);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    // The throttle may create the trace buffer, change the detail level, and
                    // change the service type. The new service type is stored on the binding
                    // element so later messages on this binding use it.
                    SPIThrottle.cSPIThrottle.SaveReadStatistics(buffer.Count, message, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                // The header line goes in at index 0 so it comes before any lines the throttle
                // added. When the throttle is absent or adds nothing, the buffer stays null and
                // nothing is traced.
                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("ReadMessage with BufferManager. ServiceName={0}, ContentType={1}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                                           m_BindingElement.ServiceName, contentType, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);

                return message;
            }
            catch (Exception MELRADEXEx)
            {
                // Exceptions are attached. If the inner read failed the exception is rethrown;
                // otherwise the message that was read is returned.
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (message is null)
                    throw;
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return message;
        }

        public override Message ReadMessage(Stream stream, int maxSizeOfHeaders, string contentType)
        {
            Message message = null;
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                // Wraps the incoming stream so bytes are counted as the inner encoder reads them.
                // No session or job id is known here, so Guid.Empty is passed for both.
                var CountingStream = new CountingStream(m_BindingElement, stream, Guid.Empty, Guid.Empty, MachineNameFromURI(m_BindingElement.EndpointAddress));
                message = m_InnerEncoder.ReadMessage(CountingStream, maxSizeOfHeaders, contentType);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    // Uses the count read from the stream so far, because a stream has no buffer
                    // length to use.
                    SPIThrottle.cSPIThrottle.SaveReadStatistics(CountingStream.BytesReadFromStream, message, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("ReadMessage from Stream. ServiceName={0}, maxSizeOfHeaders={1:n0}, ContentType={2}, IsEmpty={3}, IsFault={4}, ServiceType={5}",
                                                          m_BindingElement.ServiceName, maxSizeOfHeaders, contentType, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);

                return message;
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (message is null)
                    throw;
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return message;
        }

        /// <summary>
        /// Not an override. It only runs when code calls it directly on a CountingEncoder.
        /// </summary>
        public Message ReadMessage(ArraySegment<byte> buffer, BufferManager bufferManager)
        {
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            Message message = null;

            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                message = m_InnerEncoder.ReadMessage(buffer, bufferManager);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    SPIThrottle.cSPIThrottle.SaveReadStatistics(buffer.Count, message, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("ReadMessage with BufferManager. ServiceName={0}, IsEmpty={1}, IsFault={2}, ServiceType={3}",
                                           m_BindingElement.ServiceName, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);

                return message;
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (message is null)
                    throw;
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return message;
        }

        public Message ReadMessage(Stream stream, int maxSizeOfHeaders)
        {
            Message message = null;
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;

            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                var CountingStream = new CountingStream(m_BindingElement, stream, Guid.Empty, Guid.Empty, MachineNameFromURI(m_BindingElement.EndpointAddress));
                message = m_InnerEncoder.ReadMessage(CountingStream, maxSizeOfHeaders);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    SPIThrottle.cSPIThrottle.SaveReadStatistics(CountingStream.BytesReadFromStream, message, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("ReadMessage from Stream. ServiceName={0}, maxSizeOfHeaders={1:n0}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                                                          m_BindingElement.ServiceName, maxSizeOfHeaders, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);

                return message;
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (message is null)
                    throw;
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return message;
        }

        public override ArraySegment<byte> WriteMessage(Message message, int maxMessageSize, BufferManager bufferManager, int messageOffset)
        {
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var Buffer = new ArraySegment<byte>();
            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                // The sequence id is always 0 on this path.
                var SequenceId = 0;
                // The inner encoder writes the bytes first. Buffer.Count is then the encoded size
                // reported to the throttle.
                Buffer = m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager, messageOffset);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    SPIThrottle.cSPIThrottle.SaveWriteStatistics(Buffer.Count, message, SequenceId, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType, m_BindingElement.MaxMessageSize);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("WriteMessage with BufferManager to ArraySegment. ServiceName={0}, maxMessageSize={1}, messageOffset={2:n0}, IsEmpty={3}, IsFault={4}, ServiceType={5}",
                                                          m_BindingElement.ServiceName, MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount((long)maxMessageSize), messageOffset, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                // If the failure came before the inner write produced bytes, the write is retried
                // without counting so the caller still gets an encoded message. An exception from
                // this retry is not caught here.
                if (Buffer.Count == 0)
                    Buffer = m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager, messageOffset);
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return Buffer;
        }

        public ArraySegment<byte> WriteMessage(Message message, int maxMessageSize, BufferManager bufferManager)
        {
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            var Buffer = new ArraySegment<byte>();
            try
            {
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                var SequenceId = 0;
                Buffer = m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager);
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    SPIThrottle.cSPIThrottle.SaveWriteStatistics(Buffer.Count, message, SequenceId, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType, m_BindingElement.MaxMessageSize);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("WriteMessage with BufferManager to ArraySegment. ServiceName={0}, maxMessageSize={1}, IsEmpty={2}, IsFault={3}, ServiceType={4}",
                                                          m_BindingElement.ServiceName, MELRADEXBaseSource.cMELRADEX.MELRADEX_FormatByteCount((long)maxMessageSize), message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (Buffer.Count == 0)
                    Buffer = m_InnerEncoder.WriteMessage(message, maxMessageSize, bufferManager);
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }

            return Buffer;
        }

        public override void WriteMessage(Message message, Stream stream)
        {
            // Save and restore possibly wrong LogTaskId if this is called within another WCF service context.
            string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
            bool MessageWritten = false;
            try
            {
                // Create bound stream wrapper to count bytes received on Read streams.
                // Set TaskID based on the Binding.  If Context or Configuration is null, then Binding.LogTaskId will return TaskID from MELRADEXClient constructor.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                StringBuilder LogLineBuffer = null;
                var LogDetailLevel = (MELRADEXEnums.LogDetailLevels)MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.DetailLevel;
                Guid SessionId = Guid.Empty, JobID = Guid.Empty;
                var SequenceId = 0;
                // Writes through a counting wrapper. The bytes are counted by CountingStream
                // rather than passed to the throttle.
                m_InnerEncoder.WriteMessage(message, new CountingStream(m_BindingElement, stream, SessionId, JobID, MachineNameFromURI(m_BindingElement.EndpointAddress)));
                MessageWritten = true;
                if (SPIThrottle.cSPIThrottle is not null)
                {
                    var CurServiceType = m_BindingElement.ServiceType;
                    // Passes 0 bytes because the stream path has no buffer size. The count for
                    // this path comes from the CountingStream wrapper.
                    SPIThrottle.cSPIThrottle.SaveWriteStatistics(0, message, SequenceId, ref LogLineBuffer, ref LogDetailLevel, ref CurServiceType, m_BindingElement.MaxMessageSize);
                    m_BindingElement.ServiceType = CurServiceType;
                }

                if (LogLineBuffer is not null)
                    LogLineBuffer.Insert(0, string.Format("WriteMessage to Stream. ServiceName={0}, IsEmpty={1}, IsFault={2}, ServiceType={3}",
                                           m_BindingElement.ServiceName, message.IsEmpty, message.IsFault, m_BindingElement.ServiceType) + Environment.NewLine);
                WriteTraceLines(LogLineBuffer, LogDetailLevel);
            }
            catch (Exception MELRADEXEx)
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, MELRADEXEx);
                if (!MessageWritten)
                    throw;
            }
            finally
            {
                // Reset original LogTaskId if this is being called within another WCF service call.
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }
        }

        /// <summary>
        /// Extract the HostName from the remote endpoint's Uri.
        /// </summary>
        /// <param name="AbsoluteUri">Remote EndpointAddress's Uri.AbsoluteUri.</param>
        /// <returns>The connecting host's name from the Uri.</returns>
        private string MachineNameFromURI(string AbsoluteUri)
        {
            string tMachineName = null;
            tMachineName = MELRADEXBaseSource.cMELRADEX.MELRADEX_NoBackslashAtEnd(AbsoluteUri).ToUpperInvariant();
            int tI = tMachineName.IndexOf("://");
            if (tI >= 0)
                tMachineName = tMachineName.Substring(tI + 3);
            tI = tMachineName.IndexOf(":");
            // tI > 0 leaves a string that starts with ':' untouched.
            if (tI > 0)
                tMachineName = tMachineName.Substring(0, tI);
            return tMachineName;
        }

        /// <summary>
        /// Breaks TraceMsg into CRLF segmented lines and adds each with current date/time to the logfile .
        /// </summary>
        /// <param name="TraceMsg">StringBuilder of next message to log (as a non-thread-specific entry).</param>
        /// <param name="LogDetailLevel">(MELRADEXEnums.LogDetailLevels)LogDetailLevel being used at the time of the TraceMsg creation by caller.</param>
        private void WriteTraceLines(StringBuilder TraceMsg, MELRADEXEnums.LogDetailLevels LogDetailLevel)
        {
            // A null buffer means the throttle produced no trace text, so nothing is logged.
            if (TraceMsg is null)
                return;
            // Written under the current task id only when the detail level includes
            // LogWCFDescChanges.
            if ((LogDetailLevel & MELRADEXEnums.LogDetailLevels.LogWCFDescChanges) != 0)
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString());
            // When routine tracing is on and another non-empty task id is current, the same text
            // is also written under the binding's task id. The original id is appended to that
            // line and restored afterwards.
            if (SPIThrottle.RoutineTraceLevel > 0 && MELRADEXBaseSource.cMELRADEX.LogTaskId != "" && MELRADEXBaseSource.cMELRADEX.LogTaskId != m_BindingElement.LogTaskId)
            {
                string OriginalLogTaskId = MELRADEXBaseSource.cMELRADEX.LogTaskId;
                MELRADEXBaseSource.cMELRADEX.LogTaskId = m_BindingElement.LogTaskId;
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg.ToString() + ", OriginalLogTaskId=" + OriginalLogTaskId);
                MELRADEXBaseSource.cMELRADEX.LogTaskId = OriginalLogTaskId;
            }
        }
    }
}
