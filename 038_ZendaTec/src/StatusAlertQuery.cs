using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Text;
using ElvaVo;

namespace ZendaTec
{
    /// <summary>
    /// The filter of an alert query (CommandRequest.StatusAlertQuery): alerts whose EventTime lies in
    /// LowEventTime..HighEventTime, chosen further by Flags and AlertTypes. The flag values are the
    /// ones the scheduling service tests (MFTEnums.AlertFilterFlags: resolved, unresolved, the
    /// request's folder and file name excluded, the request's relation dropped, alerts since the
    /// schedule last started).
    /// </summary>
    [DataContract]
    public class StatusAlertQuery
    {
        [Flags]
        public enum StatusAlertQuery_Flags
        {
            None = 0x0,
            Resolved = MFTEnums.AlertFilterFlags.AlertFilterFlags_IncludeResolved,
            UnResolved = MFTEnums.AlertFilterFlags.AlertFilterFlags_IncludeUnResolved,
            ExcludeFolderIds = MFTEnums.AlertFilterFlags.AlertFilterFlags_FolderMatchesRelation,
            ExcludeFileNames = MFTEnums.AlertFilterFlags.AlertFilterFlags_FileNameMatchesRelation,
            IncludeOtherRelations = MFTEnums.AlertFilterFlags.AlertFilterFlags_RelationsBroken,
            Only_TimeLessThanOrEqual = MFTEnums.AlertFilterFlags.AlertFilterFlags_UseScheduleId
        }

        [DataMember(Order = 1)]
        public StatusAlertQuery_Flags Flags { get; set; }

        [DataMember(Order = 2)]
        public DateTime LowEventTime { get; set; }

        [DataMember(Order = 3)]
        public DateTime HighEventTime { get; set; }

        [DataMember(Order = 4)]
        public int MaxRecordsToReturn { get; set; }

        [DataMember(Order = 5)]
        public List<MFTEnums.AlertFilter_FilterTypes> AlertTypes { get; set; }

        /// <summary>
        /// The copy gets its own AlertTypes list.
        /// </summary>
        public StatusAlertQuery Clone()
        {
            StatusAlertQuery NewVal = (StatusAlertQuery)MemberwiseClone();
            if (AlertTypes != null)
            {
                NewVal.AlertTypes = new List<MFTEnums.AlertFilter_FilterTypes>(AlertTypes);
            }
            return NewVal;
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder(256);
            sb.AppendFormat("StatusAlertQuery Flags={0}, LowEventTime={1:yyyy-MM-dd HH:mm:ss}, HighEventTime={2:yyyy-MM-dd HH:mm:ss}, MaxRecordsToReturn={3:n0}",
                Flags, LowEventTime, HighEventTime, MaxRecordsToReturn);
            if (AlertTypes != null)
            {
                sb.AppendFormat(", AlertTypes={0}", String.Join(",", AlertTypes));
            }
            return sb.ToString();
        }
    }
}
