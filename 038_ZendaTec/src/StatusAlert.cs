using System;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    /// <summary>
    /// One alert of a schedule, as the scheduling service returns it in CommandRequest.StatusAlerts
    /// for a StatusAlertQuery. The alert's folder is carried as DestNodeId.
    /// </summary>
    [DataContract]
    public class StatusAlert
    {
        [DataMember(Order = 1)]
        public int AlertId { get; set; }
        [DataMember(Order = 2)]
        public Guid MFTAlertId { get; set; }
        [DataMember(Order = 3)]
        public int ScheduleId { get; set; }
        [DataMember(Order = 4)]
        public int RelationId { get; set; }
        [DataMember(Order = 5)]
        public Guid RuleSetId { get; set; }
        [DataMember(Order = 6)]
        public string JobName { get; set; }
        [DataMember(Order = 7)]
        public long DestNodeId { get; set; }
        [DataMember(Order = 8)]
        public string FileName { get; set; }
        [DataMember(Order = 9)]
        public string DisplayPath { get; set; }
        [DataMember(Order = 10)]
        public DateTime EventTime { get; set; }
        [DataMember(Order = 11)]
        public DateTime ReportTime { get; set; }
        [DataMember(Order = 12)]
        public bool IsResolved { get; set; }
        [DataMember(Order = 13)]
        public string ResolvedByUser { get; set; }
        [DataMember(Order = 14)]
        public byte EventSeverity { get; set; }
        [DataMember(Order = 15)]
        public short EventCategory { get; set; }
        [DataMember(Order = 16)]
        public short AlertType { get; set; }
        [DataMember(Order = 17)]
        public string Message { get; set; }
        [DataMember(Order = 18)]
        public int Flags { get; set; }

        public StatusAlert Clone()
        {
            return (StatusAlert)MemberwiseClone();
        }

        /// <summary>
        /// Approximate size used to split long alert lists into segments: the fixed members plus a
        /// two-byte length and the UTF-8 bytes of each of the five strings.
        /// </summary>
        public int ClassSize
        {
            get
            {
                int SizeBase = (sizeof(int) * 4)                  // AlertId, ScheduleId, RelationId, Flags
                    + (16 * 2)                                    // 2 Guids
                    + (sizeof(long) * 3)                          // DestNodeId, EventTime, ReportTime
                    + sizeof(bool) + sizeof(byte) + (sizeof(short) * 2);

                UTF8Encoding coder = new UTF8Encoding();
                SizeBase += (sizeof(UInt16) * 5) + coder.GetByteCount(JobName + FileName + DisplayPath + ResolvedByUser + Message);
                return (SizeBase);
            }
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder(1024);
            sb.AppendFormat("StatusAlert AlertId={0}, MFTAlertId={1}, ScheduleId={2:n0}, RelationId={3:n0}, RuleSetId={4}",
                AlertId, MFTAlertId, ScheduleId, RelationId, RuleSetId);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    JobName={0}, DestNodeId={1:n0}, FileName={2}, DisplayPath={3}", JobName, DestNodeId, FileName, DisplayPath);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    EventTime={0:yyyy-MM-dd HH:mm:ss}, ReportTime={1:yyyy-MM-dd HH:mm:ss}, IsResolved={2}, ResolvedByUser={3}",
                EventTime, ReportTime, IsResolved, ResolvedByUser);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    EventSeverity={0}, EventCategory={1}, AlertType={2}, Flags={3}", EventSeverity, EventCategory, AlertType, Flags);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    Message={0}", Message);
            return sb.ToString();
        }
    }
}
