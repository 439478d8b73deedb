/*
 * Carries one change notice as a data contract. It holds folder, schedule, relation, rule and job
 * identifiers, a new status, and a long flag set of what changed. Optional parts are a list of
 * endpoint clients and a job group status. The two int enums repeat a few ObjChangeFlags bits
 * under other names. Both DateTime setters clear the Kind marker, and the constructor starts
 * NextExecution at MELRADEXBase.DBDateZero. ToString writes a multi-line trace, Clone copies the
 * client list, and ClassSize caches a byte estimate on first read.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Text;

using LandaRia;
using ElvaVo;

namespace ZendaTec
{
    [DataContract]
    public class ObjectChange
    {
        private DateTime _NextExecution;
        private DateTime _LastStarted;
        [DataMember(Order = 1)]
        public MELRADEXEnums.PropertyPageTypes PropertyType { get; set; }
        [DataMember(Order = 2)]
        public int FolderId { get; set; }
        [DataMember(Order = 3)]
        public int ScheduleId { get; set; }
        [DataMember(Order = 4)]
        public int RelationId { get; set; }
        [DataMember(Order = 5)]
        public int RuleNumber { get; set; }
        [DataMember(Order = 6)]
        public Guid JobId { get; set; }
        [DataMember(Order = 7)]
        public Guid DBGuid { get; set; }
        [DataMember(Order = 8)]
        public MELRADEXEnums.JobObjectStatus NewStatus { get; set; }
        [Flags]
        public enum ObjChangeFlags : long
        {
            None = 0,
            Scheduled = 0x1,
            Deleted = 0x2,
            NewObj = 0x4,
            Preview = 0x8,
            ReSeq = 0x10,
            Restore = 0x20,
            RefreshTree = 0x40,
            SignalFromExternal = 0x80,
            HasArchivePaths = 0x100,
            SecurityChange = 0x200,
            PriorityChange = 0x400,
            FTPChange = 0x800,
            ArchiveChange = 0x1000,
            AlertsChange = 0x2000,
            ServersChange = 0x4000,
            EndpointJob = 0x8000,
            OnlyRunStatusChanged = 0x10000,
            ForLogReceiver = 0x20000,
            JobGroup = 0x40000,

            Async = 0x80000,                    // Desktop: the change is sent without waiting
            NoComplete = 0x100000,
            DeleteChildrenWizard = 0x200000,
            DeletedCLSItem = 0x400000,
            WizardCreated = 0x800000,
            JobStatusChange = 0x1000000,        // Scheduler
            NewJob = 0x2000000,                 // Scheduler
            Selected = 0x4000000,               // Scheduler

            // Other names the programs use for the flags above (same bits).
            Delete = Deleted,
            OJC_Delete = Deleted,
            Create = NewObj,
            OJC_New = NewObj,
            OJC_UpdatePreview = Preview,
            OJC_Restore = Restore,
            OJC_Archive = ArchiveChange,

            IsDbStateChange = 0x8000000,        // Status service: a database state change
            UpdatedDB = 0x10000000,             // Desktop: the database was updated

            // Desktop names for the bits above (same bits).
            Add = NewObj,
            AddOrAttach = NewObj,
            ocInsert = NewObj,
            Remove = Deleted,
            ocDelete = Deleted,
            IsRestore = Restore,
            AskPreview = Preview,
            PermissionsChanged = SecurityChange,
            SecurityChanged = SecurityChange,
            LogReceiverJob = ForLogReceiver,
            ocLogReceiverChanged = ForLogReceiver,

            // Desktop: what part of a tree object changed. The int range is full, so these take
            // the bits above it.
            Enable = 0x100000000,               // permissions pushed to children from outside
            AddOption = 0x200000000,
            EndpointsChanged = 0x400000000,
            RulesChanged = 0x800000000,
            ocRuleChanged = RulesChanged,
            ocDifferentialChanged = 0x1000000000,
            ocDifferentialScheduleChanged = 0x2000000000,
            ContainerChanged = 0x4000000000,    // the job's root set changed
            RootChanged = ContainerChanged,
            PropertiesChanged = 0x8000000000,
            RootOptionsChanged = 0x10000000000,
        }

        /// <summary>
        /// The Flags bits under the names the status service, the status monitor and the desktop test.
        /// </summary>
        [Flags]
        public enum ObjectChangeFlags
        {
            None = 0,
            /// <summary>
            /// The casts keep these values in step with ObjChangeFlags. Only bits that fit in an
            /// int can be mirrored this way, so the bits from 0x100000000 up have no counterpart
            /// here.
            /// </summary>
            Deleted = (int)ObjChangeFlags.Deleted,
            IsDbStateChange = (int)ObjChangeFlags.IsDbStateChange
        }

        [Flags]
        public enum ChangeFlags
        {
            None = 0,
            Delete = (int)ObjChangeFlags.Deleted,
            UpdatedDB = (int)ObjChangeFlags.UpdatedDB
        }
        [DataMember(Order = 9)]
        public ObjChangeFlags Flags { get; set; }
        [DataMember(Order = 10)]
        public DateTime NextExecution
        {
            get { return _NextExecution; }
            set { _NextExecution = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        [DataMember(Order = 11)]
        public string JobName { get; set; }
        [DataMember(Order = 12)]
        public int JetToken { get; set; }
        [DataMember(Order = 13)]
        public List<string> EndpointClients { get; set; }
        [DataMember(Order = 14)]
        public int ServerId { get; set; }
        [DataMember(Order = 15)]
        public MELRADEXBase.MELRADEXProgramIds PublisherType { get; set; }
        [DataMember(Order = 16)]
        public Guid RuleSetId { get; set; }
        [DataMember(Order = 17)]
        public Guid JobKey { get; set; }
        [DataMember(Order = 18)]
        public string ChangeText { get; set; }
        /// <summary>
        /// The Order values jump from 18 to 20; no member uses 19.
        /// </summary>
        [DataMember(Order = 20)]
        public JobGroupStatus JobGroup { get; set; }
        [DataMember(Order = 21)]
        public Int64 ExecId { get; set; }
        [DataMember(Order = 22)]
        public DateTime LastStarted
        {
            get { return _LastStarted; }
            set { _LastStarted = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
        }
        public override string ToString()
        {
            StringBuilder SB = new StringBuilder(2048);
            SB.Append("ObjectChange ");
            SB.AppendFormat("PropertyType={0}, FolderId={1}, ScheduleId={2}, RelationId={3}, RuleNumber={4}", PropertyType.ToString(), FolderId, ScheduleId, RelationId, RuleNumber);
            SB.Append(Environment.NewLine); SB.Append("    ");
            SB.AppendFormat("JobId={0}, DBGuid={1}, JetToken={2}, ServerId={3:n0}", JobId.ToString(), DBGuid.ToString(), JetToken, ServerId);
            SB.Append(Environment.NewLine); SB.Append("    ");
            // LastStarted is Unspecified after its setter, and DateTime.ToLocalTime treats
            // Unspecified as UTC. So the stored value prints shifted by the local offset, for
            // example 12:00 stored prints as 14:00 at UTC+2, while NextExecution below prints
            // unshifted.
            SB.AppendFormat("ExecId={0:n0}", ExecId, "{#,0}"); SB.AppendFormat(", LastStarted.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastStarted.ToLocalTime());
            SB.Append(Environment.NewLine); SB.Append("    ");
            SB.AppendFormat("RuleSetId={0}, JobName={1}, PublisherType={2}", RuleSetId, JobName, PublisherType);
            SB.AppendFormat(", JobKey={0}", JobKey);
            SB.Append(Environment.NewLine); SB.Append("    ");
            SB.AppendFormat("NewStatus={0}, Flags={1}, NextExecution={2:yyyy-MM-dd HH:mm:ss}", NewStatus.ToString(), Flags.ToString(), NextExecution);
            SB.AppendFormat(", ChangeText={0}", ChangeText);
            SB.AppendFormat(", ClassSize={0:n0}", ClassSize, "{#,0}");
            if (SharedHelper.TraceSerializedSizes)
                SB.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize<ObjectChange>(this), "{#,0}");
            if (EndpointClients != null)
            {
                SB.Append(Environment.NewLine); SB.Append("    ");
                SB.Append("EndpointClients="); SB.Append(string.Join(", ", EndpointClients.ToArray()));
            }
            // The job group's own ToString text follows after a blank line.
            if (JobGroup != null)
            {
                SB.Append(Environment.NewLine); SB.Append(Environment.NewLine);
                SB.Append(JobGroup.ToString());
            }
            return SB.ToString();
        }
        /// <summary>
        /// This is a shallow copy with a new EndpointClients list holding the same strings, so
        /// adding or removing clients on the copy leaves the original's list alone. JobGroup and
        /// the cached _ClassSize carry over as they are.
        /// </summary>
        public ObjectChange Clone()
        {
            ObjectChange LocalClone = null;
            LocalClone = (ObjectChange)this.MemberwiseClone();
            if (this.EndpointClients != null)
                LocalClone.EndpointClients = new List<string>(this.EndpointClients);
            return LocalClone;
        }
        #region Constructors
        public ObjectChange()
        {
            // The assignment goes through the property rather than the field, so the start value
            // passes through the Kind-clearing setter.
            this.NextExecution = LandaRia.MELRADEXBase.DBDateZero;
        }
        #endregion Constructors
        private int _ClassSize;
        public int ClassSize
        {
            get
            {
                // The value is computed on first read; later reads return the cached value while
                // it is non-zero. So changes afterwards to JobName, ChangeText, JobGroup or
                // EndpointClients are not reflected.
                if (_ClassSize == 0)
                {
                    // The estimate is a fixed 148 (36 + 24 + 24 + 64), plus 4 and the UTF-8 length
                    // of JobName and ChangeText joined, plus the job group's ClassSize. Each
                    // client then adds 8, 2 and its UTF-8 length, and a null client counts as
                    // empty. For example, JobName "Nightly" with clients "pc1" and "pc22" gives
                    // 148 + 4 + 7 + 16 + 5 + 6 = 186.
                    _ClassSize = 36;
                    _ClassSize += 24;
                    _ClassSize += 24;
                    _ClassSize += 64;
                    UTF8Encoding UTF8ENcoding = new UTF8Encoding();
                    _ClassSize += 4 + UTF8ENcoding.GetByteCount(JobName + ChangeText);
                    if (JobGroup != null)
                        _ClassSize += JobGroup.ClassSize;
                    if (EndpointClients != null)
                    {
                        _ClassSize += 8 * EndpointClients.Count;
                        foreach (string S in EndpointClients)
                            _ClassSize += 2 + UTF8ENcoding.GetByteCount(S ?? "");
                    }
                }
                return _ClassSize;
            }
        }
    }
}
