/*
 * Holds one log entry as a data contract and renders it as a multi-line trace text. ToString reads
 * ClassSize for a byte estimate. When SharedHelper.TraceSerializedSizes is set, ToString also adds
 * SharedHelper's serialized size. Clone gives a shallow copy that shares its strings with the
 * original.
 */
using System;
using System.Runtime.Serialization;
using System.Text;
using LandaRia;
namespace ZendaTec
{
    [DataContract]
    public class LogRecord
    {
        private DateTime _EventTime;
        [DataMember(Order = 1)]
        public DateTime EventTime { get => _EventTime; set => _EventTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        [DataMember(Order = 2)]
        public int EventNum { get; set; }
        [DataMember(Order = 3)]
        public MELRADEXBase.EventSeverity EventSeverity { get; set; }
        [DataMember(Order = 4)]
        public MELRADEXBase.EventCategory EventCategory { get; set; }
        [DataMember(Order = 5)]
        public int MsgNum { get; set; }
        [DataMember(Order = 6)]
        public string EventDesc { get; set; }

        [DataMember(Order = 7)]
        public string AgentName { get; set; }
        [DataMember(Order = 8)]
        public string FileName { get; set; }
        [DataMember(Order = 9)]
        public int ErrNum { get; set; }
        [DataMember(Order = 10)]
        public int ScheduleId { get; set; }
        [DataMember(Order = 11)]
        public int RelationId { get; set; }
        [DataMember(Order = 12)]
        public string EventSource { get; set; }

        [DataMember(Order = 13)]
        public Int64 BytesCopied { get; set; }
        [DataMember(Order = 14)]
        public Double Duration { get; set; }
        [DataMember(Order = 15)]
        public int Flags { get; set; }
        public override string ToString()
        {
            StringBuilder SB = new StringBuilder(2048);
            SB.AppendFormat("LogRecord EventTime={0:yyyy-MM-dd HH:mm:ss}", EventTime);
            SB.AppendFormat(", EventNum={0:n0}", EventNum, "{#,0}");
            SB.AppendFormat(", EventSeverity={0}", EventSeverity.ToString());
            SB.AppendFormat(", EventCategory={0}", EventCategory.ToString());
            SB.AppendFormat(", MsgNum={0}", MsgNum);
            SB.AppendFormat(", ErrNum={0}", ErrNum);
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("EventDesc={0}", EventDesc);
            SB.AppendFormat(", ClassSize={0:n0}", ClassSize, "{#,0}");
            // SharedHelper.SerializedSize is called only while the shared trace switch is on;
            // otherwise this line ends after ClassSize.
            if (SharedHelper.TraceSerializedSizes)
                SB.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<LogRecord>(this), "{#,0}");
            // The agent and file line appears only when at least one of the two names is
            // non-empty, and null counts as empty through the ?? fallback.
            if (((FileName ?? string.Empty).Length > 0) || ((AgentName ?? string.Empty).Length > 0))
            {
                SB.Append(Environment.NewLine);
                SB.Append("    ");
                SB.AppendFormat("AgentName={0}", AgentName);
                SB.AppendFormat(", FileName={0}", FileName);
            }
            SB.Append(Environment.NewLine);
            SB.Append("    ");
            SB.AppendFormat("ScheduleId={0}", ScheduleId);
            SB.AppendFormat(", RelationId={0}", RelationId);
            SB.AppendFormat(", BytesCopied={0:n0}", BytesCopied, "{#,0}");
            // Duration holds seconds and prints as a TimeSpan, so 90.5 shows as 00:01:30.5000000.
            // TimeSpan.FromSeconds throws for NaN or out-of-range values, and ToString then fails.
            SB.AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Duration));
            SB.AppendFormat(", Flags={0}", Flags.ToString());
            if ((EventSource ?? string.Empty).Length > 0)
            {
                SB.Append(Environment.NewLine);
                SB.Append("    ");
                SB.AppendFormat("EventSource={0}", EventSource);
            }
            return SB.ToString();
        }
        public LogRecord Clone()
        {
            return (LogRecord)this.MemberwiseClone();
        }
        public int ClassSize
        {
            get
            {
                // This is an estimate, recomputed on each read: a fixed 88 (32 + 32 + 3 * 8), plus
                // 8, plus the UTF-8 length of the four joined strings, with null joining as empty.
                // For example, EventDesc "Copy done" with the other three null gives 88 + 8 + 9 =
                // 105.
                int lngSize = (32 + 32 + 3 * 8);
                UTF8Encoding UTF8ENcoding = new UTF8Encoding();
                lngSize += 8 + UTF8ENcoding.GetByteCount(this.EventDesc + this.AgentName + this.FileName + this.EventSource);
                return lngSize;
            }

        }
    }
}
