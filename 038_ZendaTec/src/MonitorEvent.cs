/*
 * Describes one file change as a data contract: its relation, root, subfolder and rule, its USN
 * positions, and the file's attributes, dates, size and security bytes. All four date members
 * start at MELRADEXBase.DBDateZero, and their setters clear the Kind marker. ToString builds a
 * multi-line trace that includes ClassSize. Clone makes a copy that owns its FRN, Security and
 * SPIEx, and the four-argument Clone builds on it to retarget that copy.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using LandaRia;
using ElvaVo;
namespace ZendaTec
{
    [Serializable]
    [DataContract]
    public class MonitorEvent
    {
        [DataMember(Order = 1)]
        public int RelationId { get; set; }
        [DataMember(Order = 2)]
        public int RootIndex { get; set; }
        [DataMember(Order = 3)]
        public string Subfolder { get; set; }
        [DataMember(Order = 4)]
        public string FileName { get; set; }
        [DataMember(Order = 5)]
        public int RuleIndex { get; set; }
        [DataMember(Order = 6)]
        public Int64 USN { get; set; }
        [DataMember(Order = 7)]
        public Int64 NextUSN { get; set; }
        [DataMember(Order = 8)]
        public FRN FRN { get; set; }
        [DataMember(Order = 9)]
        public Int64 EventTimestamp { get; set; }
        [DataMember(Order = 10)]
        public ElvaVo.MELRADEXEnums.USN_ReasonCodes USN_ReasonCode { get; set; }
        [DataMember(Order = 11)]
        public WinAPIs.FileAttributes FileAttributes { get; set; }
        /// <summary>
        /// This is not a data member. It casts FileAttributes to and from System.IO.FileAttributes
        /// by numeric value, so only the WinAPIs value is serialized.
        /// </summary>
        public FileAttributes FileIOAttributes
        {
            get { return (FileAttributes)this.FileAttributes; }
            set { this.FileAttributes = (WinAPIs.FileAttributes)value; }
        }
        [DataMember(Order = 12)]
        public EventFlags Flags { get; set; }
        [DataMember(Order = 13)]
        public Int64 VolumeId { get; set; }
        private DateTime _ModificationDate = LandaRia.MELRADEXBase.DBDateZero;
        [DataMember(Order = 14)]
        public DateTime ModificationDate
        {
            get
            {
                return _ModificationDate;
            }
            // Like the other three date setters, this keeps the clock value and only marks it
            // Unspecified.
            set { _ModificationDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        private DateTime _FileCreationDate = LandaRia.MELRADEXBase.DBDateZero;
        [DataMember(Order = 15)]
        public DateTime FileCreationDate
        {
            get { return _FileCreationDate; }
            set { _FileCreationDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        [DataMember(Order = 16)]
        public int SecurityError { get; set; }
        [DataMember(Order = 17)]
        public byte[] Security { get; set; }
        [DataMember(Order = 18)]
        public Int64 FileSize { get; set; }
        [DataMember(Order = 19)]
        public MELRADEXExceptionData SPIEx { get; set; }
        [DataMember(Order = 20)]
        public string AccessedBy { get; set; }
        [DataMember(Order = 21)]
        public byte[] ArchiveSecurity { get; set; }

        private DateTime _ArchiveCreateDate = LandaRia.MELRADEXBase.DBDateZero;
        [DataMember(Order = 22)]
        public DateTime ArchiveCreateDate
        {
            get { return _ArchiveCreateDate; }
            set { _ArchiveCreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        private DateTime _ArchiveEventDate = LandaRia.MELRADEXBase.DBDateZero;
        [DataMember(Order = 23)]
        public DateTime ArchiveEventDate
        {
            get { return _ArchiveEventDate; }
            set { _ArchiveEventDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        [DataMember(Order = 24)]
        public Int64 JournalEndUSN { get; set; }
        [DataMember(Order = 25)]
        public FRN ParentFRN { get; set; }
        /// <summary>
        /// This is a public field rather than a property, but as a data member it is serialized
        /// like the properties around it.
        /// </summary>
        [DataMember(Order = 26)]
        public int ReadJournalCount;
        [DataMember(Order = 27)]
        public string NewRelativePath { get; set; }
        public override string ToString()
        {
            StringBuilder SB = new StringBuilder(4096);

            SB.Append("MonitorEvent ");
            SB.AppendFormat("RelationId={0}, RootIndex={1}, ClassSize={2:n0}", this.RelationId, this.RootIndex, this.ClassSize, "{#,0}");
            if (SharedHelper.TraceSerializedSizes)
                SB.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<MonitorEvent>(this), "{#,0}");
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("Subfolder={0}", this.Subfolder);
            SB.AppendFormat(", FileName={0}", this.FileName);
            SB.AppendFormat(", NewRelativePath={0}", this.NewRelativePath);
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            // The three USN values print in hex, so 4096 shows as 0x1000.
            SB.AppendFormat("USN=0x{0:x}, NextUSN=0x{1:x}, JournalEndUSN=0x{2:x}", this.USN, this.NextUSN, this.JournalEndUSN);
            SB.AppendFormat(", ReadJournalCount={0:n0}", this.ReadJournalCount, "{#,0}");
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("{0}, Parent{1}", this.FRN.ToString(), this.ParentFRN.ToString());
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("RuleIndex={0}, FileIOAttributes={1}", this.RuleIndex, this.FileIOAttributes.ToString());
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            // EventTimestamp is treated as a Windows file time (100-nanosecond ticks since 1601
            // UTC), and DateTime.FromFileTime converts it to local time. A negative value makes
            // that call throw.
            SB.AppendFormat("EventTimestamp.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.fff}, Flags={1}", DateTime.FromFileTime(this.EventTimestamp), this.Flags.ToString());
            SB.AppendFormat(", AccessedBy={0}", this.AccessedBy);
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("USN_ReasonCode={0}", this.USN_ReasonCode.ToString());
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            if (this.ArchiveSecurity != null)
                SB.AppendFormat("ArchiveSecurity.Length={0:n0}", this.ArchiveSecurity.Length, "{#,0}");
            else
                SB.Append("ArchiveSecurity=(none)");
            SB.AppendFormat(", ArchiveCreateDate={0:yyyy-MM-dd HH:mm:ss}", this.ArchiveCreateDate);
            SB.AppendFormat(", ArchiveEventDate={0:yyyy-MM-dd HH:mm:ss}", this.ArchiveEventDate);
            // The volume, dates, size, security and SPIEx block (indented by 4) is written only
            // for a non-zero VolumeId, so with VolumeId 0 none of it shows even if those members
            // are set.
            if (this.VolumeId != 0)
            {
                SB.Append(Environment.NewLine);
                SB.Append("    ");
                SB.AppendFormat("VolumeId={0:n0}, ModificationDate={1:yyyy-MM-dd HH:mm:ss.FFF}, FileCreationDate={2:yyyy-MM-dd HH:mm:ss.FFF}", this.VolumeId, this.ModificationDate, this.FileCreationDate, "{#,0}", "{#,0}");
                SB.Append(Environment.NewLine);
                SB.Append("    ");
                SB.AppendFormat("FileSize={0:n0}, SecurityError=0x{1:x}", this.FileSize, this.SecurityError, "{#,0}");
                if (this.Security != null)
                    SB.AppendFormat(", Security.Length={0:n0}", this.Security.Length, "{#,0}");
                else
                    SB.Append(", Security=(none)");
                if (this.SPIEx != null)
                {
                    SB.Append(Environment.NewLine);
                    SB.Append(this.SPIEx.ToString(4));
                }

            }
            return SB.ToString();
        }
        /// <summary>
        /// The copy keeps the journal and file data, and only these four location members are
        /// overwritten. It also carries the source's cached _ClassSize, which MemberwiseClone
        /// copies.
        /// </summary>
        public MonitorEvent Clone(int RelationId, int RootIndex, string Subfolder, int RuleIndex)
        {
            MonitorEvent LocalClone = this.Clone();
            LocalClone.RelationId = RelationId;
            LocalClone.RootIndex = RootIndex;
            LocalClone.Subfolder = Subfolder;
            LocalClone.RuleIndex = RuleIndex;
            return LocalClone;
        }
        /// <summary>
        /// MemberwiseClone copies every field; FRN, Security and SPIEx are then replaced so edits
        /// to them on the clone leave the original alone. ArchiveSecurity, ParentFRN and the
        /// strings stay as MemberwiseClone left them.
        /// </summary>
        public MonitorEvent Clone()
        {
            MonitorEvent LocalClone = null;
            LocalClone = (MonitorEvent)this.MemberwiseClone();
            LocalClone.FRN = new FRN { FRN1 = this.FRN.FRN1, FRN2 = this.FRN.FRN2 };
            if (this.Security != null)
            {
                // GetUpperBound(0) + 1 equals Length for this one-dimensional array, so the new
                // buffer matches the source size.
                LocalClone.Security = new byte[this.Security.GetUpperBound(0) + 1];
                Array.Copy(this.Security, LocalClone.Security, this.Security.Length);
            }
            if (this.SPIEx != null)
                LocalClone.SPIEx = this.SPIEx.Clone();
            return LocalClone;
        }
        private int _ClassSize;
        public int ClassSize
        {
            get
            {
                // The value is computed on first read and cached. The sum is at least 187, so it
                // is never zero, and later reads return it even after the strings or Security
                // change.
                if (_ClassSize == 0)
                {
                    // The estimate is a fixed 179 (35 + 56 + 16 + 72), plus 8 and the UTF-8 length
                    // of the four joined strings, plus the Security length. For example, Subfolder
                    // "Data", FileName "a.txt", the other two null and 20 Security bytes give 179
                    // + 8 + 9 + 20 = 216.
                    _ClassSize = 35;
                    _ClassSize += 56;
                    _ClassSize += 16;
                    _ClassSize += 72;
                    UTF8Encoding UTF8ENcoding = new UTF8Encoding();
                    _ClassSize += (8 + UTF8ENcoding.GetByteCount(Subfolder + FileName + AccessedBy + NewRelativePath));
                    if (this.Security != null)
                        _ClassSize += this.Security.Length;
                }
                return _ClassSize;
            }
        }
        [Flags]
        public enum EventFlags
        {
            None = 0,
            DoNotProcess = 0x1,
            FileLockHeld = 0x2,
            USNStopFound = 0x4,
            PossiblePathChange = 0x8,
            /// <summary>
            /// ScanReason masks bits 16 to 23, and the Scan values after it are codes inside that
            /// mask, not single bits. For example, a test for the ScanRequested bit 0x80000 is also
            /// true for ScanJrnlSmall 0xb0000 and ScanFRNNotFound 0xc0000.
            /// </summary>
            ScanReason = 0xff0000,
            ScanOptimize = 0x40000,
            ScanRequested = 0x80000,
            ScanJrnlSmall = 0xb0000,
            ScanFRNNotFound = 0xc0000,
            ScanLargeJrnl = 0xd00000,
            ScanBadUSN = 0xe00000,
            ScanNewJrnl = 0xf00000
        }
    }
}
