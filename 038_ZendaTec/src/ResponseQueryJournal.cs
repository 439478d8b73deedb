/*
 * Returns the result of a journal query for one relation root as a data contract. It holds the
 * journal id, the current end and valid USN range, sizes, the age of the oldest record and the
 * volume, plus ExData when the query failed. ToString prints USNs as hex and byte counts through
 * MELRADEXBase.FormatByteCount, then adds either the exception details or "Result=Success".
 */
using System;
using System.Runtime.Serialization;
using System.Text;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Used to return journal Query results.
    /// </summary>
    [DataContract]
    public class ResponseQueryJournal
    {
        [DataMember(Order = 1)]
        public Guid RequestId { get; set; }
        [DataMember(Order = 2)]
        public Guid JobId { get; set; }
        [DataMember(Order = 3)]
        public Guid ComServiceId { get; set; }
        [DataMember(Order = 4)]
        public Int32 RelationId { get; set; }
        [DataMember(Order = 5)]
        public Int32 RootIndex { get; set; }
        /// <summary>
        /// ToString treats a null ExData as success; a non-null value is printed on its own line in
        /// place of the success marker.
        /// </summary>
        [DataMember(Order = 6)]
        public MELRADEXExceptionData ExData { get; set; }
        [DataMember(Order = 7)]
        public long JournalId { get; set; }
        [DataMember(Order = 8)]
        public long USNCurrentEnd { get; set; }
        [DataMember(Order = 9)]
        public long JournalSize { get; set; }
        [DataMember(Order = 10)]
        public long MaximumSize { get; set; }
        [DataMember(Order = 11)]
        public long AllocationDelta { get; set; }
        [DataMember(Order = 12)]
        public long FirstUSN { get; set; }
        [DataMember(Order = 13)]
        public long MinValidUSN { get; set; }
        [DataMember(Order = 14)]
        public long MaxValidUSN { get; set; }
        [DataMember(Order = 15)]
        public TimeSpan AgeOldest { get; set; }
        [DataMember(Order = 16)]
        public long VolumeId { get; set; }

        /// <summary>
        /// The copy is shallow, so it shares ExData with this object, unlike
        /// ResponseToRequest.Clone, which clones ExData; RequestId is kept unchanged.
        /// </summary>
        public ResponseQueryJournal Clone()
        {
            return (ResponseQueryJournal)this.MemberwiseClone();
        }

        public override string ToString()
        {
            StringBuilder sb = new(4096);
            sb.Append(string.Format("ResponseQueryJournal JobId={0}, RelationId={1}, RootIndex={2}, JournalId=0x{3:x}",
                JobId, RelationId, RootIndex, JournalId));
            sb.Append(Environment.NewLine);
            // Sizes go through FormatByteCount while USNs stay hex. For example, a FirstUSN of
            // 4096 prints as 0x1000.
            sb.Append(string.Format("    USNCurrentEnd=0x{0:x}, JournalSize={1}, AgeOldest={2}, MaximumSize={3}, AllocationDelta={4}, FirstUSN=0x{5:x}",
                USNCurrentEnd, MELRADEXBase.FormatByteCount(JournalSize), AgeOldest, MELRADEXBase.FormatByteCount(MaximumSize),
                MELRADEXBase.FormatByteCount(AllocationDelta), FirstUSN));
            sb.Append(Environment.NewLine);
            // VolumeId uses n0, so 1234567 prints with group separators, for example 1,234,567
            // under a culture that uses commas.
            sb.Append(string.Format("    MinValidUSN=0x{0:x}, MaxValidUSN=0x{1:x}, RequestId={2}, ComServiceId={3}, VolumeId={4:n0}",
                MinValidUSN, MaxValidUSN, RequestId.ToString(), ComServiceId.ToString(), VolumeId));
            if (ExData != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(ExData.ToString());
            }
            else
            {
                sb.Append(", Result=Success");
            }
            return sb.ToString();
        }
    }
}
