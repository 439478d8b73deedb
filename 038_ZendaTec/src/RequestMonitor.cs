/*
 * Carries a monitor request from a client to the host service as a data contract. It holds the job
 * and root the request targets, the request type, the journal USN range and size, option flags,
 * the requester's identity and the monitor rules. ToString writes all of these over several
 * indented lines and then each rule. Clone returns a copy that has its own rules array.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    /// <summary>
    /// Used by Monitor client to send a request to the Monitor host service.
    /// </summary>
    [DataContract]
	public class RequestMonitor
	{
		public enum RequestTypes : int
		{
			None = 0,
			StartMonitor,
			StopMonitor,
			ReadJournal,
			QueryJournal,
			PauseJournal,
			ResizeJournal,
			EndRelation,
			EndJob
		}

		[Flags]
		public enum RequestFlags : int
		{
			None = 0,
			SetEndJournalUSN = 1,
			ReturnAgeOldest = 2,
			MonitorOpenFiles = 4,
			MonitorSecurity = 8,
			FileLocking = 16,
			ClearAnyPriorJob = 32,
			LongFRNScan = 64,
			DoNotReturnLocks = 128,
		}

		[DataMember(Order = 1)]
		public Guid RequestId {get; set;}
		[DataMember(Order = 2)]
		public Guid JobId {get; set;}
		[DataMember(Order = 3)]
		public Guid JobKey {get; set;}
		[DataMember(Order = 4)]
		public Guid ComServiceId {get; set;}
		[DataMember(Order = 5)]
		public string JobDisplayId {get; set;}
		[DataMember(Order = 6)]
		public RequestTypes RequestType {get; set;}
		[DataMember(Order = 7)]
		public int RelationId {get; set;}
		[DataMember(Order = 8)]
		public int RootIndex {get; set;}
		[DataMember(Order = 9)]
		public string RootPath {get; set;}
		[DataMember(Order = 10)]
		public long StartJournalId {get; set;}
		[DataMember(Order = 11)]
		public long StartUSN {get; set;}
		[DataMember(Order = 12)]
		public long StopUSN {get; set;}
		[DataMember(Order = 13)]
		public long MaxJournalSize {get; set;}
		[DataMember(Order = 14)]
		public RequestFlags Flags {get; set;}
		[DataMember(Order = 15)]
		public string RequestorUserId {get; set;}
		/// <summary>
		/// An alias for RequestorUserId with no DataMember, so only the Requestor spelling is
		/// serialized; both names read and write one value.
		/// </summary>
		public string RequesterUserId { get { return RequestorUserId; } set { RequestorUserId = value; } }
		[DataMember(Order = 16)]
		public string RequestorMachine {get; set;}
		public string RequesterMachine { get {return RequestorMachine;} set {RequestorMachine = value;} }
		[DataMember(Order = 17)]
		public MonitorRule[] Rules {get; set;}
		[DataMember(Order = 18)]
		public bool ViaServiceBus {get; set;}
		[DataMember(Order = 19)]
		public long VolumeId {get; set;}
		[DataMember(Order = 20)]
		public int ClientVersion {get; set;}
        [DataMember(Order = 23)]
        public Guid RuleSetId { get; set; }

        /// <summary>
        /// Joins JobKey, RelationId and RootIndex with '|'. For example, RelationId 3 and RootIndex
        /// 0 give "&lt;JobKey guid&gt;|3|0". The key is rebuilt on each read and is not serialized.
        /// </summary>
        public string RootKey {get {return JobKey.ToString() + "|" + RelationId.ToString() + "|" + RootIndex.ToString();}}

		public override string ToString()
		{
			StringBuilder sb = new(4096);
			sb.AppendFormat("RequestMonitor JobId={0}, JobDisplayId={1}" + Environment.NewLine + 
				"    RequestType={2}, JobKey={3}" + Environment.NewLine +
				"    RelationId={4}, RootIndex={5}, VolumeId={6:n0}, RootPath={7}", JobId.ToString(), JobDisplayId, RequestType.ToString(),
				JobKey.ToString(), RelationId, RootIndex, VolumeId, RootPath);
			sb.Append(Environment.NewLine);
			// USNs and the journal id print as hex with a 0x prefix; MaxJournalSize prints with
			// group separators through n0.
			sb.AppendFormat("    MaxJournalSize={0:n0}, StartJournalId=0x{1:x}, StartUSN=0x{2:x}, StopUSN=0x{3:x}, Flags={4}" + Environment.NewLine + 
				"    RequestId={5}, RequesterUserId={6}, RequesterMachine={7}" + Environment.NewLine +
				"    ComServiceId={8}, ViaServiceBus={9}, ClientVersion=0x{10:x}", MaxJournalSize, StartJournalId, StartUSN, StopUSN, Flags.ToString(), 
				RequestId.ToString(), RequesterUserId, RequesterMachine, ComServiceId.ToString(), ViaServiceBus, ClientVersion);
			sb.AppendFormat(", RuleSetId={0}", RuleSetId);
			// Rules may be null, and then no rule lines are written; otherwise a blank line comes
			// before each rule.
			if (Rules != null)
			{
				foreach (MonitorRule Rule in Rules)
				{
					sb.Append(Environment.NewLine);
					sb.Append(Environment.NewLine);
					sb.Append(Rule.ToString());
				}
			}
			return sb.ToString();
		}

		public RequestMonitor() { }
		
		public RequestMonitor Clone()
		{
			RequestMonitor rm = null;
			rm = (RequestMonitor)this.MemberwiseClone();
			// The copy keeps the original RequestId, unlike PublisherRequest.Clone, which issues a
			// new one.
			rm.RequestId = RequestId;
			if (Rules != null)
			{
				// MemberwiseClone would share the Rules array, so a new array is built here and
				// each rule is cloned into it. GetUpperBound(0) + 1 is the array length: four
				// rules give an upper bound of 3 and a new array of 4.
				rm.Rules = new MonitorRule[Rules.GetUpperBound(0) + 1];
				for (int ii = 0; ii <= Rules.GetUpperBound(0); ii++)
				{
					rm.Rules[ii] = Rules[ii].Clone();
				}
			}
			return rm;
		}
	}
}
