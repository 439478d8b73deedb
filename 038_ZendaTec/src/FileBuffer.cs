using LandaRia;
using ElvaVo;
using System;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    /// <summary>
    /// A buffer of the FileTaskWorker's data to be sent across the WCF connection.
    /// </summary>
    [DataContract]
    public class FileBuffer
    {
        /// <summary>
        /// Lives as RecBlockDesc
        /// </summary>
        [Flags]
        public enum sectDescFlags
        {
            NotSet = 0,
            /// <summary>
            /// Bit 0 is both the file data type and the marker for the last block, so it is tested
            /// as a flag and never as a whole value.
            /// </summary>
            FileData = 0x1, //bit 0, 1=last  //Actually the base flags.
                                            //DeltaSigFlags.AddData = 0x1
            DeltaSignatures = 0x4,
            DeltaHeaders = 0x8,
            StreamHdr = 0x10,
            Compressed = 0x100,  // added 10-20-2009 as part of file basis delta detection update; for now only used for fileheaders; likely to be used on data in the future

            UdpTransmission = 0x200, //data to be sent via UDP

            /// <summary>
            /// Called out also in same-named enum in MELRADEXBackupRead. This is vestigial.
            /// see WORK NOTES, 4/15/2016.
            /// </summary>
            ResendBlock = 0x400,
            BackupRead = 0x800, //VestigialRequestBackupRead

            /// <summary>
            /// indicates that all resend blocks must be sent in the current reply buffer
            /// </summary>
            ResendAllBlocks = 0x1000,
            /// <summary>
            /// These are powers of two, so they combine with the type bits in BlockType; compare
            /// with a mask rather than with ==.
            /// </summary>
            StreamEOF = 0x20000,
            LastOfSequence = 0x40000,

            ReplyNeeded = 0x80000,  //Value = 524288 (copied* from MELRADEXFileIO.ProcessFileOnManager)

            IsReply = 0x100000,  //Value = 1048576 (copied* from MELRADEXFileIO.ProcessFileOnManager)

            Encrypted = 0x200000,  // Encrypted using aes algorithm

            // Block states of the agent's copy tasks.
            EofTransfer = 0x400000,
            ResetDestFile = 0x800000,
            ResumeSendsFromOrigin = 0x1000000,
            UseCallingToDestination = 0x2000000,
            EncryptListPaths = 0x4000000,

            // Other names the agent uses for the same bits.
            secData = FileData,
            secDataSignature = DeltaSignatures,
            sectCompressed = Compressed,
            secCompressInflate = Compressed,
            ResendBufferRequest = ResendBlock,
            ResendAllBufferRequest = ResendAllBlocks,
            sectIsAtEOS = StreamEOF,
            secEndOfData = StreamEOF,
            sectIsAtEOF = LastOfSequence,
            secEndOfDataGroup = LastOfSequence,
            SECT_DESC_LAST_DATA = StreamEOF,
            SECT_DESC_BACKUP_READ = BackupRead,
            SourceMedia = 0x8000000,
            DeltaDevice = 0x10000000,
        }

        [DataMember(Order = 1)]
        public sectDescFlags BlockType { get; set; }

        [DataMember(Order = 2)]
        public int SequenceNumber { get; set; }

        /// <summary>
        /// When SignatureData, this shows the number of times a chain has been followed.
        /// </summary>
        [DataMember(Order = 3)]
        public int SignatureRecursionLevel { get; set; }

        [DataMember(Order = 4)]
        public long BlockOffset { get; set; }

        [DataMember(Order = 5)]
        public int BufferOffset { get; set; }

        [DataMember(Order = 6)]
        public int DataInBuffer { get; set; }

        /// <summary>
        /// In the reply, this indicates the number of bytes processed from the source buffer in modes that change the 
        /// buffersize during the processing.  // Note that just like the source, the reply does not have to show the full
        ///  number of bytes in the bytes processed (DataInBuffer).
        /// </summary>
        [DataMember(Order = 7)]
        public int BytesProcessed { get; set; }

        [DataMember(Order = 8)]
        public int HeaderBytesInBuffer { get; set; }

        [DataMember(Order = 9)]
        public WinAPIs.StreamIds StreamId { get; set; }

        [DataMember(Order = 10)]
        public string StreamName { get; set; }

        [DataMember(Order = 11)]
        public byte[] Buffer { get; set; }

        //
        // Public Functions
        //

        public override string ToString()
        {
            StringBuilder result = new StringBuilder(1024);

            result.AppendFormat("FileBuffer BlockType={0}", BlockType.ToString());
            result.AppendFormat(", BlockOffset={0:n0}", BlockOffset);
            if (Buffer != null)
                result.AppendFormat(", Buffer.Length={0:n0}", Buffer.Length);
            else
                result.Append(", Buffer is Nothing");

            result.Append(Environment.NewLine);
            result.Append("    ");
            result.AppendFormat("DataInBuffer={0:n0}", DataInBuffer);
            result.AppendFormat(", BufferOffset={0:n0}", BufferOffset);
            result.AppendFormat(", BytesProcessed={0:n0}", BytesProcessed);
            result.AppendFormat(", SequenceNumber={0:n0}", SequenceNumber);
            result.AppendFormat(", SignatureRecursionLevel={0}", SignatureRecursionLevel);

            result.Append(Environment.NewLine);
            result.Append("    ");
            result.AppendFormat("HeaderBytesInBuffer={0:n0}", HeaderBytesInBuffer);
            result.AppendFormat(", StreamId={0}", StreamId);
            result.AppendFormat(", StreamName={0}", StreamName);

            return result.ToString();
        }

        public FileBuffer Clone()
        {
            // The copy keeps the header fields but drops the data: Buffer is null and BufferOffset
            // is 0. Call CloneReferences to copy the bytes.
            FileBuffer result = (FileBuffer)MemberwiseClone();

            //Manual clone of referenced objects:
            result.Buffer = null;
            result.BufferOffset = 0;

            return result;
        }

        /// <summary>
        /// Seperate the code that clones the references so that the 
        /// same class can be used with circular procedures for recursion.
        /// </summary>
        public void CloneReferences(FileBuffer Destination)
        {
            if (this.Buffer != null && this.DataInBuffer > 0)
            {
                Destination.Buffer = BufferManager.GetBuffer(this.DataInBuffer, false);
                Array.Copy(this.Buffer, this.BufferOffset, Destination.Buffer, 0, this.DataInBuffer);
            }
        }
    }

}
