/*
 * Carries one publisher's status to subscribing clients as a DataContract. It holds fixed
 * identifying fields (ids, machine, date, flags) plus optional parts: connection info, job status
 * and statistics, action arrays, lock statuses, client machine names and an ObjectChangeList that
 * can be very large. ClassSize estimates the byte size of the whole package and caches it.
 * MoveStatus uses those estimates to split the package into a copy that fits a byte budget, moving
 * parts out of this instance and leaving StatusChange bits set for the parts still held here.
 * ToString and StatusPackageSummary render long and short text for tracing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using LandaRia;

using ElvaVo;


namespace ZendaTec
{
    /// <summary>
    /// Status Package
    /// </summary>
	[DataContract]
	public class StatusPackage
	{
        /// <summary>
        /// Every member is a distinct power of two, so values combine with | and are tested with
        /// &amp;; for example JobUsesLocking | SQLProtectJob gives 9, and (9 &amp; SQLProtectJob)
        /// != 0.
        /// </summary>
        [Flags]
		public enum StatusPkg_Flags
		{
			None = 0,
			JobUsesLocking = 1, LockingErrors = 2, SyncEndpointClient = 4, SQLProtectJob = 8,
			MFTRuleSet = 0x10, PromptForStartComment = 0x20, PromptForStopComment = 0x40, ForLogReceiver = 0x80,
            GroupStatus = 0x100, InMFTScheduledGroup = 0x200, DeletingRoots = 0x400,
            // Set by the scheduler and the desktop.
            IsRemoteAgent = 0x800, IsAlternateAgent = 0x1000, SchedulingDisabled = 0x2000, FolderNotActive = 0x4000, Async = 0x8000,
            /// <summary>
            /// This bit is also exposed as StatusPackagesFlags.RunningNotCompleted, so renumbering
            /// it here changes that value too.
            /// </summary>
            RunningNotCompleted = 0x10000,
            // Set on a PublisherInfo (its Flags are these flags).
            UpdatingMaster = 0x20000, EndPointDetails = 0x40000, Log = 0x80000, InvokeJobs = 0x100000,
            // Set by the scheduler on the status of a schedule's job and relation.
            JobStatusPkg = 0x200000, RelationStatusPkg = 0x400000
		}

        /// <summary>
        /// The Flags bits under the names the status monitor tests.
        /// </summary>
        [Flags]
        public enum StatusPackagesFlags
        {
            /// <summary>
            /// Every non-zero member takes its value from StatusPkg_Flags, so casting Flags to this
            /// type keeps the same bits; GroupStatus (0x100) reads as IsGroup.
            /// </summary>
            None = 0,
            SourceXXX = StatusPkg_Flags.SyncEndpointClient,
            SQLProtectOption = StatusPkg_Flags.SQLProtectJob,
            PromptForStartComment = StatusPkg_Flags.PromptForStartComment,
            PromptForStopComment = StatusPkg_Flags.PromptForStopComment,
            IsGroup = StatusPkg_Flags.GroupStatus,
            RunningNotCompleted = StatusPkg_Flags.RunningNotCompleted
        }

        /// <summary>
        /// Outdated!!  Only left in here to avoid serialization issues.
        /// </summary>
        public Dictionary<Guid, LockStatus> LockStatusList { get; set; }
        /// <summary>
        /// Reports as true by the FileTraxSrv process when the Caching service has updates for the Clients that have not yet been transmitted.
        /// </summary>
        public bool ChangesPending { get; set; }

        /// <summary>
        /// Propagates the detailed level info that the Subscribing client system requested to the Publisher instance.
        /// </summary>
        public SubscribeRequest.StatusDetailFlags PublisherDetailLevel { get; set; }

        /// <summary>
        /// Builds a multi-line trace text: header lines of identifiers, counts and ClassSize, then
        /// one block per non-null optional part, each block introduced by a blank line. Parts that
        /// are null are left out entirely.
        /// </summary>
        public override string ToString()
		{
			StringBuilder sb = new StringBuilder(2048);
			sb.Append("StatusPackage ");
			sb.AppendFormat("PublisherType={0}, JobId={1}, PublisherDetailLevel={2}", PublisherType.ToString() , JobId.ToString(), PublisherDetailLevel.ToString());
			sb.AppendFormat(", RequestId={0}", RequestId);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    ScheduleId={0}", ScheduleId);
			sb.AppendFormat(", RuleSetId={0}", RuleSetId);
			sb.AppendFormat(", DBGuid={0}", DBGuid);
			sb.AppendFormat(", JobKey={0}", JobKey);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    PublisherMachine={0}, LastChangeDate={1:yyyy-MM-dd HH:mm:ss}", PublisherMachine, LastChangeDate);
			sb.AppendFormat(", ChangesPending={0}", ChangesPending);
            // Reading ClassSize here computes the estimate if it is not cached yet and stores it
            // in _ClassSize, so later reads return that stored value.
            sb.AppendFormat(", ClassSize={0:n0}", ClassSize);
            if (SharedHelper.TraceSerializedSizes)
            { // Relatively slow, as it serializes for measurement.  Only do it if the component is configured to do so.
                sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
            }
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    StatusChange={0}, Flags={1}", StatusChange.ToString(), Flags.ToString());
            sb.AppendFormat(", NumSystemAlerts={0:n0}", NumSystemAlerts);
            sb.AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts);

            // Names are joined with a trailing comma after each, and the final character is then
            // removed; for ["A","B"] the line ends "ClientMachines=A,B".
            if (ClientMachines != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append("    ClientMachines=");

                foreach (string sTmp in this.ClientMachines)
                {
                    sb.Append(sTmp);
                    sb.Append(",");
                }

                // remove last comma
                sb.Remove(sb.Length - 1, 1);
            }

			// The null-coalescing check makes a null string and an empty string both count as
			// absent, so no line is written for either.
			if ((ScanSubFolder ?? string.Empty).Length > 0)
			{
                sb.Append(Environment.NewLine);
                sb.AppendFormat("    ScanSubFolder={0}", ScanSubFolder);
			}
			if ((Messages ?? string.Empty).Length > 0)
			{
                sb.Append(Environment.NewLine);
                sb.AppendFormat("    Messages={0}", Messages);
			}

			// Nested objects supply their own text through ToString; each is set off by a blank
			// line.
			if (this.DBConnectInfo != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(this.DBConnectInfo.ToString());
			}
			if (this.JobStatus != null)
			{
                sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(this.JobStatus.ToString());
			}
			if (this.JobStatistics != null)
			{
				sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.Append(this.JobStatistics.ToString());
			}
            if (this.JobStatisticsL != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.Append(this.JobStatisticsL.ToString());
            }

            if (this.RelationStatistics != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                // RelationStatistics has the same type as JobStatistics, so this label is what
                // tells the two blocks apart in the output.
                sb.Append("RelationStatistics ");
                sb.Append(this.RelationStatistics.ToString());
            }

			// blnFirst puts one newline before the first item and two (a blank line) before each
			// later one; for items A and B the block reads "FileActionStatuses: (2 items)",
			// newline, A, blank line, B.
			if (this.FileActionStatuses != null)
			{
                sb.Append(Environment.NewLine);
				sb.Append(Environment.NewLine);
				sb.AppendFormat("FileActionStatuses: ({0:n0} items)", this.FileActionStatuses.Count());
				bool blnFirst = true;

				foreach (FileActionStatus stat in this.FileActionStatuses)
				{
					if (!blnFirst)
					{
                        sb.Append(Environment.NewLine);
					}
					else
					{
						blnFirst = false;
					}
                    sb.Append(Environment.NewLine);
					sb.Append(stat.ToString());
				}
			}
			if (this.PendingActions != null)
			{
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
				sb.AppendFormat("PendingActions: ({0:n0} items)", this.PendingActions.Count());
				bool blnFirst = true;

				foreach (FileActionStatus stat in this.PendingActions)
				{
					if (!blnFirst)
					{
                        sb.Append(Environment.NewLine);
					}
					else
					{
						blnFirst = false;
					}
                    sb.Append(Environment.NewLine);
					sb.Append(stat.ToString());
				}
			}
			if (this.QueuedForRetry != null)
			{
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
				sb.AppendFormat("QueuedForRetry: ({0:n0} items)", this.QueuedForRetry.Count());
				// Retry entries are plain strings, printed one per line with no blank line between
				// them.
				foreach (string sVal in this.QueuedForRetry)
				{
                    sb.Append(Environment.NewLine);
					sb.Append(sVal);
				}
			}
			if (this.LockStatuses != null)
			{
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
				sb.AppendFormat("LockStatuses: ({0:n0} items)", this.LockStatuses.Count());
				bool blnFirst = true;

				foreach (LockStatus stat in this.LockStatuses)
				{
					if (!blnFirst)
					{
                        sb.Append(Environment.NewLine);
					}
					else
					{
						blnFirst = false;
					}
                    sb.Append(Environment.NewLine);
					sb.Append(stat.ToString());
				}
			}
            // Only the dictionary values are printed; the Guid keys do not appear in the text.
            if (this.LockStatusList != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append(Environment.NewLine);
                sb.AppendFormat("LockStatusList: ({0:n0} items)", this.LockStatusList.Count);
                bool blnFirst = true;

                foreach (LockStatus stat in this.LockStatusList.Values)
                {
                    if (!blnFirst)
                    {
                        sb.Append(Environment.NewLine);
                    }
                    else
                    {
                        blnFirst = false;
                    }
                    sb.Append(Environment.NewLine);
                    sb.Append(stat.ToString());
                }
            }

            if (ObjectChangeList != null)
            { // process typically has a few million ObjectChange elements in this List.
                // The count header is written inside the loop, on the first element, so an empty
                // list adds nothing at all. Every element, including the first, is preceded by a
                // blank line.
                bool blnFirst = true;
                foreach (ObjectChange chg in ObjectChangeList)
                {
                    sb.Append(Environment.NewLine);
                    sb.Append(Environment.NewLine);
                    if (blnFirst)
                    {
                        blnFirst = false;
                        sb.AppendFormat("ObjectChangeList.Count={0:n0}", ObjectChangeList.Count);
                        sb.Append(Environment.NewLine);
                    }
                    sb.Append(chg.ToString());
                }
            }
			return sb.ToString();
		}

        /// <summary>
        /// A short summary, has less detail than <c>ToString()</c> does.
        /// </summary>
        /// <returns></returns>
        public string StatusPackageSummary()
        {
            // Writes the same header as ToString, minus ClassSize and SerializedSize. It then
            // lists only the names of the optional parts that are non-null, so its cost does not
            // grow with the size of ObjectChangeList or the arrays.
            StringBuilder sb = new StringBuilder(2048);
            sb.Append("StatusPackageSummary ");
            sb.AppendFormat("PublisherType={0}, JobId={1}, PublisherDetailLevel={2}", PublisherType.ToString(), JobId.ToString(), PublisherDetailLevel.ToString());
            sb.AppendFormat(", RequestId={0}", RequestId);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    ScheduleId={0}", ScheduleId);
            sb.AppendFormat(", RuleSetId={0}", RuleSetId);
            sb.AppendFormat(", DBGuid={0}", DBGuid);
            sb.AppendFormat(", JobKey={0}", JobKey);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    PublisherMachine={0}, LastChangeDate={1:yyyy-MM-dd HH:mm:ss}", PublisherMachine, LastChangeDate);
            sb.AppendFormat(", ChangesPending={0}", ChangesPending);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    StatusChange={0}, Flags={1}", StatusChange.ToString(), Flags.ToString());
            sb.AppendFormat(", NumSystemAlerts={0:n0}", NumSystemAlerts);
            sb.AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts);

            if (ClientMachines != null)
            {
                sb.Append(Environment.NewLine);
                sb.Append("    ClientMachines=");

                foreach (string sTmp in this.ClientMachines)
                {
                    sb.Append(sTmp);
                    sb.Append(",");
                }

                // remove last comma
                sb.Remove(sb.Length - 1, 1);
            }

            if ((ScanSubFolder ?? string.Empty).Length > 0)
            {
                sb.Append(Environment.NewLine);
                sb.AppendFormat("    ScanSubFolder={0}", ScanSubFolder);
            }
            if ((Messages ?? string.Empty).Length > 0)
            {
                sb.Append(Environment.NewLine);
                sb.AppendFormat("    Messages={0}", Messages);
            }

            //
            // list classes present
            //
            sb.Append(Environment.NewLine);
            // Each present part appends its name followed by ", ", and the final two characters
            // are trimmed after the last check.
            sb.Append("    Classes present: ");

            if (DBConnectInfo != null)
            {
                sb.Append("DBConnectInfo, ");
            }
            if (JobStatus != null)
            {
                sb.Append("JobStatus, ");
            }
            if (JobStatistics != null)
            {
                sb.Append("JobStatistics, ");
            }
            if (JobStatisticsL != null)
            {
                sb.Append("JobStatisticsL, ");
            }
            if (RelationStatistics != null)
            {
                sb.Append("RelationStatistics, ");
            }
            if (FileActionStatuses != null)
            {
                sb.Append("FileActionStatuses, ");
            }
            if (PendingActions != null)
            {
                sb.Append("PendingActions, ");
            }
            if (QueuedForRetry != null)
            {
                sb.Append("QueuedForRetry, ");
            }
            if (LockStatuses != null)
            {
                sb.Append("LockStatuses, ");
            }
            if (LockStatusList != null)
            {
                sb.Append("LockStatusList, ");
            }
            if (ObjectChangeList != null)
            {
                sb.Append("ObjectChangeList, ");
            }

            //
            // remove last comma & space
            //
            sb.Length -= 2;

            return sb.ToString();
        }

        /// <summary>
        /// The backing field starts at MELRADEXBase.DBDateZero instead of default(DateTime).
        /// LastChangeDate carries no DataMember attribute, so a DataContractSerializer leaves it
        /// out of the contract.
        /// </summary>
        DateTime _LastChangeDate = MELRADEXBase.DBDateZero;
        public DateTime LastChangeDate
        {
            get { return _LastChangeDate; }
            set { _LastChangeDate = value; }
        }

        /// <summary>
        /// Status Messages related to dispatching of Notification instructions.
        /// </summary>
        [DataMember(Order = 31)]
        public List<ObjectChange> ObjectChangeList
        {
            get;
            set;
        }

        /// <summary>
        /// Unique IDs for both Requests (and Responses).
        /// </summary>
        [DataMember(Order = 32)]
        public Guid RequestId { get; set; }

        /// <summary>
        /// DataMember Order fixes the sequence in which members are written; the numbers run 1 to
        /// 22, then 31, 32 and 34, and renumbering changes the serialized element order.
        /// </summary>
        [DataMember(Order = 1)]
        public MELRADEXBase.MELRADEXProgramIds PublisherType { get; set; }
        [DataMember(Order = 2)]
        public string PublisherMachine { get; set; }
        [DataMember(Order = 3)]
        public Guid JobId { get; set; }
        [DataMember(Order = 4)]
        public Guid DBGuid { get; set; }
        [DataMember(Order = 5)]
        public int ScheduleId { get; set; }
        [DataMember(Order = 6)]
        public DBConnectInfo DBConnectInfo { get; set; }
        [DataMember(Order = 7)]
        public JobStatus JobStatus { get; set; }
        [DataMember(Order = 8)]
        public JobStatistics JobStatistics { get; set; }
        /// <summary>
        /// RelationStatistics reuses the JobStatistics type; MoveStatus moves it under its own
        /// StatusChange bit.
        /// </summary>
        [DataMember(Order = 9)]
        public JobStatistics RelationStatistics { get; set; }
        [DataMember(Order = 10)]
        public FileActionStatus[] FileActionStatuses { get; set; }
        [DataMember(Order = 11)]
        public FileActionStatus[] PendingActions { get; set; }
        [DataMember(Order = 12)]
        public string[] QueuedForRetry { get; set; }
        [DataMember(Order = 13)]
        public LockStatus[] LockStatuses { get; set; }
        [DataMember(Order = 14)]
        public string ScanSubFolder { get; set; }
        [DataMember(Order = 15)]
        public string Messages { get; set; }     // Like SPV Msg_t
        /// <summary>
        /// In MoveStatus each bit marks a part that still has to be sent. A bit is set on the
        /// returned copy when that part moves, and cleared here once the part is fully moved.
        /// </summary>
        [DataMember(Order = 16)]
        public PublisherInfo.StatusChangeFlags StatusChange { get; set; }
        [DataMember(Order = 17)]
        public StatusPkg_Flags Flags { get; set; }
        [DataMember(Order = 18)]
        public List<string> ClientMachines { get; set; }
        [DataMember(Order = 19)]
        public Guid RuleSetId { get; set; }
        [DataMember(Order = 20)]
        public JobStatisticsL JobStatisticsL { get; set; }
        [DataMember(Order = 21)]
        public Guid JobKey { get; set; }
        [DataMember(Order = 22)]
        public Int32 NumSystemAlerts { get; set; }
        [DataMember(Order = 34)]
        public Int32 NumSystemUnresolvedAlerts { get; set; }

        /// <summary>
        /// This function returns a copy of this instance with it's data members cleared out based on what would 
        /// actually fit in the number of bytes passed.  If the total size of this class is less than or equal to 
        /// the BytesAvail then everything is moved to the returned copy and this instance is cleared.
        /// </summary>
        /// <param name="BytesAvail"></param>
        /// <returns></returns>
        public StatusPackage MoveStatus(int BytesAvail)
        {
            // Works in two modes. If the whole package fits in BytesAvail, the clone takes every
            // part and this instance is emptied of them. Otherwise the clone is stripped to its
            // header and the header cost is charged, then parts are offered in a fixed order. Each
            // part moves only if its estimated cost still fits; a part that does not fit stays
            // here with its StatusChange bit, and a later, smaller part may still fit.
            StatusPackage Status = null;

            //
            // create a copy
            //
            Status = (StatusPackage)this.MemberwiseClone();
            // MemberwiseClone is a shallow copy, so the clone shares the same arrays and lists as
            // this instance until the references are reassigned below. Zeroing the clone's cache
            // makes its ClassSize recompute from its own contents.
            Status._ClassSize = 0;      // this gets calculated
            Status.ChangesPending = false;
            Status.LockStatusList = null; // outdated

            //
            // clear in case all is moved
            //
            _ClassSize = 0;
            // _ClassSize was zeroed just before this check, so ClassSize is recomputed from the
            // current contents. An exact fit (size equal to BytesAvail) counts as fitting.
            if (ClassSize <= BytesAvail)
            {
                // all fits now in transmission packet
                ChangesPending = false;
                // Only the optional parts and StatusChange are cleared here; identifiers, strings
                // and Flags stay on this instance. With StatusChange at None, nothing is left
                // marked as pending.
                this.StatusChange = PublisherInfo.StatusChangeFlags.None;
                this.DBConnectInfo = null;
                this.FileActionStatuses = null;
                this.JobStatistics = null;
                this.JobStatisticsL = null;
                this.JobStatus = null;
                this.LockStatuses = null;
                this.PendingActions = null;
                this.QueuedForRetry = null;
                this.RelationStatistics = null;
                this.ClientMachines = null;
                this.ObjectChangeList = null;
                _ClassSize = 0;
                // return the full copy, everything fits in the transmission packet
                return Status;
            }
            
            //
            // move biggest parts
            //
            ChangesPending = true;
            // The clone's StatusChange is rebuilt from None so it carries only the bits of parts
            // that actually move; the Basic bit moves whenever it is set, because it needs no byte
            // check.
            Status.StatusChange = PublisherInfo.StatusChangeFlags.None;
            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.Basic) != 0)
            {
                Status.StatusChange |= PublisherInfo.StatusChangeFlags.Basic;
                this.StatusChange &= ~PublisherInfo.StatusChangeFlags.Basic;
            }

            // Removing every part from the clone makes its ClassSize the header alone, which is
            // what gets charged against BytesAvail next.
            Status.DBConnectInfo = null;
            Status.FileActionStatuses = null;
            Status.JobStatistics = null;
            Status.JobStatisticsL = null;
            Status.JobStatus = null;
            Status.LockStatuses = null;
            Status.PendingActions = null;
            Status.QueuedForRetry = null;
            Status.RelationStatistics = null;
            Status.ClientMachines = null;
            Status.ObjectChangeList = null;
            // Zeroing forces the stripped clone to recompute. For example, a header of 232 bytes
            // against BytesAvail of 1000 leaves 768 bytes for parts.
            Status._ClassSize = 0;

            // we already included this in the class size
            BytesAvail -= Status.ClassSize;
            // Resetting this cache means a later ClassSize read reflects only the parts left
            // behind.
            this._ClassSize = 0;

            // An empty list is created when the bit is set but the list is null, so the branch
            // below can move it at zero cost and clear the bit.
            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.ClientMachines) != 0 && this.ClientMachines == null)
            { // StringLists are a PITA, sometimes zero rows is really an empty list, sometimes it means the list has not been built yet
                this.ClientMachines = new List<string>();
            }
            if (this.ClientMachines != null)
            {
                // Each name costs 2 bytes plus its UTF-8 length; for ["SRV1","SRV22"] that is 6 +
                // 7 = 13. The list moves only when this is strictly less than BytesAvail.
                int iBytesNeeded = 0;
                UTF8Encoding encUTF8 = new UTF8Encoding();
                foreach (string sVal in this.ClientMachines)
                {
                    iBytesNeeded += 2 + encUTF8.GetByteCount(sVal ?? string.Empty);
                }
                if (iBytesNeeded < BytesAvail)
                {
                    Status.ClientMachines = this.ClientMachines;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.ClientMachines;
                    this.ClientMachines = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.ClientMachines;
                    BytesAvail -= iBytesNeeded;
                }
            }

            // Single objects move whole or not at all, at their own ClassSize and with a strict
            // less-than test; DBConnectInfo is offered first.
            if (this.DBConnectInfo != null)
            {
                int iBytesNeeded = DBConnectInfo.ClassSize;
                if (iBytesNeeded < BytesAvail)
                {
                    Status.DBConnectInfo = this.DBConnectInfo;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.DBConnectInfo;
                    this.DBConnectInfo = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.DBConnectInfo;
                    BytesAvail -= iBytesNeeded;
                }
            }

            // JobStatistics follows the same whole-or-nothing rule and is offered before
            // JobStatisticsL and JobStatus.
            if (this.JobStatistics != null)
            {
                int iBytesNeeded = JobStatistics.ClassSize;
                if (iBytesNeeded < BytesAvail)
                {
                    Status.JobStatistics = this.JobStatistics;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.JobStatistics;
                    this.JobStatistics = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.JobStatistics;
                    BytesAvail -= iBytesNeeded;
                }
            }
            if (this.JobStatisticsL != null)
            {
                int iBytesNeeded = JobStatisticsL.ClassSize;
                if (iBytesNeeded < BytesAvail)
                {
                    Status.JobStatisticsL = this.JobStatisticsL;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.JobStatisticsL;
                    this.JobStatisticsL = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.JobStatisticsL;
                    BytesAvail -= iBytesNeeded;
                }
            }

            if (this.JobStatus != null)
            {
                int iBytesNeeded = JobStatus.ClassSize;
                if (iBytesNeeded < BytesAvail)
                {
                    Status.JobStatus = this.JobStatus;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.JobStatus;
                    this.JobStatus = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.JobStatus;
                    BytesAvail -= iBytesNeeded;
                }
            }

            // RelationStatistics is the last single object offered, before the array parts.
            if (RelationStatistics != null)
            {
                int iBytesNeeded = RelationStatistics.ClassSize;
                if (iBytesNeeded < BytesAvail)
                {
                    Status.RelationStatistics = RelationStatistics;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.RelationStatistics;
                    RelationStatistics = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.RelationStatistics;
                    BytesAvail -= iBytesNeeded;
                }
            }
            
            // When sending several locks at once these will break into multiple transmission packets...
            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.LockStatuses) != 0 && this.LockStatuses == null)
            {
                // An empty array stands in for a flagged but null list, so the empty-batch branch
                // below can move the bit.
                this.LockStatuses = new LockStatus[0];
            }
            if (this.LockStatuses != null)
            {
                // Counts how many leading locks fit by running sum, stopping at the first lock
                // that overflows. With sizes 100, 100, 100 and BytesAvail 250, the sums are 100
                // and 200; the third reaches 300, so imvToIndex ends at 2.
                int iBytesNeeded = 0;
                int imvToIndex = 0;


                for (int i = 0; i <= this.LockStatuses.GetUpperBound(0); i++)
                {
                    iBytesNeeded += this.LockStatuses[i].ClassSize;
                    if (iBytesNeeded > BytesAvail)
                    {
                        break;
                    }
                    imvToIndex++;
                }
                // Unlike the other arrays, locks can be split: a leading run moves now and the
                // rest stays here for a later call.
                if (imvToIndex > 0)
                { // part or full batch will fit
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.LockStatuses;
                    BytesAvail -= iBytesNeeded;
                    if (imvToIndex == this.LockStatuses.Count())
                    { // the whole batch will fit
                        Status.LockStatuses = this.LockStatuses;
                        this.LockStatuses = null;
                        this.StatusChange &= ~PublisherInfo.StatusChangeFlags.LockStatuses;
                    }
                    else
                    { // part of the batch fits, a second transmission packet is required
                        // In the 100/100/100 example, the clone gets locks 0 and 1, and this
                        // instance keeps a new one-element array holding lock 2. Its LockStatuses
                        // bit stays set.
                        Status.LockStatuses = new LockStatus[imvToIndex];
                        Array.Copy(this.LockStatuses, Status.LockStatuses, imvToIndex);
                        LockStatus[] remaining = new LockStatus[this.LockStatuses.Count() - imvToIndex];
                        Array.Copy(this.LockStatuses, imvToIndex, remaining, 0, this.LockStatuses.Count() - imvToIndex);
                        this.LockStatuses = remaining;
                    }
                }
                else if (this.LockStatuses.Count() == 0)
                { // cancel flag for empty batch
                    // With no locks at all, only the bit moves: the clone's LockStatuses stays
                    // null, and this instance's array and bit are cleared.
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.LockStatuses;
                    this.LockStatuses = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.LockStatuses;
                }
            }

            // FileActionStatuses is of limited value IMHO as it just means 'new work has arrived' not when completed, etc.
            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.FileActionStatuses) != 0 && this.FileActionStatuses == null)
            {
                // As with locks, a flagged but null array becomes empty so it can be moved at zero
                // cost.
                this.FileActionStatuses = new FileActionStatus[0];
            }
            if (this.FileActionStatuses != null)
            {
                // FileActionStatuses is all-or-nothing: every element's ClassSize is summed, and
                // the whole array moves only if the total is strictly less than BytesAvail. An
                // empty array costs 0, so it moves whenever BytesAvail is above 0.
                int iBytesNeeded = 0;
                for (int i = 0; i <= this.FileActionStatuses.GetUpperBound(0); i++)
                {
                    iBytesNeeded += this.FileActionStatuses[i].ClassSize;
                }
                if (iBytesNeeded < BytesAvail)
                {
                    Status.FileActionStatuses = this.FileActionStatuses;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.FileActionStatuses;
                    this.FileActionStatuses = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.FileActionStatuses;
                    BytesAvail -= iBytesNeeded;
                }
            }

            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.PendingActions) != 0 && this.PendingActions == null)
            {
                this.PendingActions = new FileActionStatus[0];
            }
            if (this.PendingActions != null)
            {
                // PendingActions uses the same all-or-nothing sum and strict test as
                // FileActionStatuses.
                int iBytesNeeded = 0;
                for (int i = 0; i <= this.PendingActions.GetUpperBound(0); i++)
                {
                    iBytesNeeded += this.PendingActions[i].ClassSize;
                }
                if (iBytesNeeded < BytesAvail)
                {
                    Status.PendingActions = this.PendingActions;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.PendingActions;
                    this.PendingActions = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.PendingActions;
                    BytesAvail -= iBytesNeeded;
                }
            }

            if ((this.StatusChange & PublisherInfo.StatusChangeFlags.QueuedForRetry) != 0 && this.QueuedForRetry == null)
            { // StringLists are a PITA, sometimes zero rows is really an empty list, sometimes it means the list has not been built yet
                this.QueuedForRetry = new string[0];
            }
            if (this.QueuedForRetry != null)
            {
                // Each entry is charged 2 bytes plus its UTF-8 length, with no extra 8 bytes per
                // entry here as ClassSize adds; ["a.txt","bb"] costs 7 + 4 = 11.
                int iBytesNeeded = 0;
                UTF8Encoding encUTF8 = new UTF8Encoding();
                for (int i = 0; i <= this.QueuedForRetry.GetUpperBound(0); i++)
                {
                    iBytesNeeded += 2 + encUTF8.GetByteCount(this.QueuedForRetry[i] ?? string.Empty);
                }
                if (iBytesNeeded < BytesAvail)
                {
                    Status.QueuedForRetry = this.QueuedForRetry;
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.QueuedForRetry;
                    this.QueuedForRetry = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.QueuedForRetry;
                    BytesAvail -= iBytesNeeded;
                }
            }

            // Notifications move as a leading batch. Each element is added while its cost fits,
            // the budget shrinks after each one, and the loop stops at the first element that does
            // not fit.
            if (this.ObjectChangeList != null && this.ObjectChangeList.Count > 0)
            { // only attempt to transmit a small batch of notifications, but the list can be millions in size and will never all fit
              // Status.ObjectChangeList and this.ObjectChangeList will have the same elements once this is done,
              // while you might expect Status.ObjectChangeList to have fewer as noted the batch process can take millions of notifications
                Status.ObjectChangeList = new List<ObjectChange>();
                int firstIndexNotAdded = -1;
                for (int i = 0; i < this.ObjectChangeList.Count; i++)
                {
                    // For example, three changes of ClassSize 40 cost 48 each; with BytesAvail
                    // 100, the first leaves 52, the second leaves 4, and the third stops the loop
                    // at index 2.
                    int iBytesNeeded = this.ObjectChangeList[i].ClassSize + 8; // pointer to object plus object overhead plus object contents
                    if (iBytesNeeded > BytesAvail)
                    {
                        firstIndexNotAdded = i;
                        break;
                    }
                        
                    Status.ObjectChangeList.Add(this.ObjectChangeList[i]);
                    // The bit is set only once an element is actually added; if the first element
                    // does not fit, the clone gets an empty list and no ObjectChange bit.
                    Status.StatusChange |= PublisherInfo.StatusChangeFlags.ObjectChange;
                    BytesAvail -= iBytesNeeded;
                }
                // -1 means the loop ran to the end, so every element was added.
                if (firstIndexNotAdded == -1)
                { // all ObjectChange rows fit in this one StatusPackage & transmission packet
                    this.ObjectChangeList = null;
                    this.StatusChange &= ~PublisherInfo.StatusChangeFlags.ObjectChange;
                }
                else
                { // removal of the list items is make the other list impossible to be as big, so trim the rows for the other list
                    // This instance keeps a new list of the elements from firstIndexNotAdded
                    // onward; in the three-change example, that is the single change at index 2,
                    // and the ObjectChange bit stays set.
                    List<ObjectChange> newOne = new List<ObjectChange>();
                    for (int i = firstIndexNotAdded; i < this.ObjectChangeList.Count; i++)
                    {
                        newOne.Add(this.ObjectChangeList[i]);
                    }
                    this.ObjectChangeList = newOne;
                }
            }

            // The returned copy holds the header and the parts that fit. This instance keeps the
            // rest, with ChangesPending true, so another call with a fresh budget takes the next
            // parts.
            return Status;
        }

		/// <summary>
		/// Cached estimate; 0 means not yet computed. It is recomputed only after something sets it
		/// back to 0, as MoveStatus does.
		/// </summary>
		int _ClassSize;
		public int ClassSize
		{
			get
			{
				if (_ClassSize == 0)
				{
					// Fixed header estimate: 16 + 4 + 3 × 32 for Guids + 8 + 3 × 32 for DateTimes
					// comes to 220 bytes before any strings.
					_ClassSize = 16;
					_ClassSize += 4;
					_ClassSize += 3 * 32;	// guids
					_ClassSize += 8;
					_ClassSize += 3 * 32;	// datetimes
					UTF8Encoding encUTF8 = new UTF8Encoding();
					// The three strings are concatenated, and in C# a null string concatenates as
					// empty. Each string is charged 2 bytes plus its UTF-8 length, so
					// PublisherMachine "HOST01" with the other two null gives 220 + 6 + 6 = 232.
					_ClassSize += 3 * 2 + encUTF8.GetByteCount(this.PublisherMachine + this.ScanSubFolder + this.Messages);
					if (this.DBConnectInfo != null)
					{
						_ClassSize += this.DBConnectInfo.ClassSize;
					}
					if (this.JobStatus != null)
					{
						_ClassSize += this.JobStatus.ClassSize;
					}
					if (this.JobStatistics != null)
					{
						_ClassSize += this.JobStatistics.ClassSize;
					}
					if (this.JobStatisticsL != null)
					{
						_ClassSize += this.JobStatisticsL.ClassSize;
					}
					if (this.RelationStatistics != null)
					{
						_ClassSize += this.RelationStatistics.ClassSize;
					}
					if (this.FileActionStatuses != null)
					{
						foreach (FileActionStatus stat in this.FileActionStatuses)
						{
							_ClassSize += stat.ClassSize;
						}
					}
					if (this.PendingActions != null)
					{
						foreach (FileActionStatus stat in this.PendingActions)
						{
							_ClassSize += stat.ClassSize;
						}
					}
					if (this.QueuedForRetry != null)
					{
						// Retry entries are charged 8 bytes each as references plus 2 bytes and
						// their UTF-8 length; ["a.txt","bb"] adds 16 + 7 + 4 = 27.
						_ClassSize += 8 * this.QueuedForRetry.Length;
						for (int i = 0; i <= this.QueuedForRetry.GetUpperBound(0); i++)
						{
							_ClassSize += 2 + encUTF8.GetByteCount(this.QueuedForRetry[i] ?? string.Empty);
						}
					}
					if (this.LockStatuses != null)
					{
						foreach (LockStatus stat in this.LockStatuses)
						{
							_ClassSize += stat.ClassSize;
						}
					}
                    // Client names are charged 2 bytes plus their UTF-8 length each, with no
                    // per-entry reference cost.
                    if (this.ClientMachines != null)
                    {
                        foreach (string stat in this.ClientMachines)
                        {
                            _ClassSize += 2 + encUTF8.GetByteCount(stat ?? string.Empty);
                        }
                    }
                    if (this.ObjectChangeList != null)
                    {
                        // Each change adds 8 bytes for its reference plus its own ClassSize, so
                        // the total grows with list length; MoveStatus charges the same ClassSize
                        // + 8 per element.
                        _ClassSize += 8 * this.ObjectChangeList.Count;
                        foreach (ObjectChange stat in this.ObjectChangeList)
                        {
                            _ClassSize += stat.ClassSize;
                        }
                    }
				}
				return _ClassSize;
			}
		}
	}
}
