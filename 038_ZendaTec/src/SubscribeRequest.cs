using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Subscription sent to ISPIStatus.Subscribe. The Requester* properties are aliases of the
    /// Requestor* members. Only the Requestor* members carry DataMember, so only they are
    /// serialized.
    /// </summary>
    [Serializable()]
    [DataContract]
    public class SubscribeRequest
    {
        /// <summary>
        /// Bit flags stored in DetailsNeeded. Several channels can be requested at once; for
        /// example, 32 | 512 = 544 asks for both commands and command responses.
        /// </summary>
        [System.Flags]
        public enum StatusDetailFlags : int
        {
            None = 0,
            ObjChanges = 1,         /* Status Change Objects (Set to Publisher) */
            Summary = 2,            /* Processed Summary data, applicable for specific Requests */
            Detailed = 4,           /* Processed Detailed data, applicable for specific Requests */
            LockStatus = 8,         /* NOT IMPLEMENTED */
            Unsubscribe = 16,       /* Unsubscribe platform object using RequesterJobId, ProgramId, and ComServiceId values */
            Commands = 32,          /* Subscribe to Command channel */
            Publisher = 64,         /* Publisher subscribing to Commands cahnnel */
            RelationStatus = 128,   /* Subscribers interested in apparent relational changes made from outside the SPI infrastructure. */
            DBConnectInfo = 256,    /* Subscriber/Publishers contacting the Service using valid DBConnectInfo. */
            CommandResponses = 512, /* Notification of command completion channel from the publisher(s). */
            FileActions = 1024,     /* Subscribed to current progress of file management functions. */
            PendingActions = 2048,  /* Subscribed to compare file management functions with SQL user modifiable items determining if any differenes would arise from execution. */
            LockStatusAll = 4096,   /* Subscribe to ALL job lock status. */
            SchedulerActions = 8192,/* Scheduler active LogId information. */
            StandAloneJobs = 16384, /* Getting all configured file I/O services, even if job is not configured. */
            RuleSetGroup = 32768,   /* Subscribing to status across all hosts associated with common rule sets. */
            RelayedRequest = 65536, /* Request is initially generated as a stub and updated by SubscribeRequestUpdate(). */

            CurrentStatus = 0x20000,                    /* A job's current status (preview) */
            CurrentStatistics = 0x40000,                /* A job's current statistics (preview) */
            JobStatus = 0x80000,                        /* Detail level of a schedule's job status publisher */
            RelationStatistics = 0x100000,              /* Relation statistics of the publishers */
            LockIds = 0x200000,                         /* Lock ids of a publisher's jobs */
            LockListIgnoreBlocked = 0x400000,           /* Lock lists are sent even to blocked subscribers */
            IndicateDirectPublisherStatus = 0x800000,   /* Told when a publisher's own status changes */
            RequestPublisherDetails = 0x1000000,        /* Publishers are asked for their detailed status */
            IncludesMFTStatus = 0x2000000,              /* Subscriber takes MFT status; never passed on to publishers */

            IsPublisher = Publisher,
            /* The desktop's name when it subscribes for the statistics of a tested agent. */
            MergeStats = RelationStatistics,
            /* Every data channel, what other than job publishers publish included; not the control bits Unsubscribe,
               Commands, Publisher and RelayedRequest. */
            AllNeeded = ObjChanges | Summary | Detailed | RelationStatus | DBConnectInfo | CommandResponses | FileActions
                | PendingActions | LockStatusAll | SchedulerActions | StandAloneJobs | RuleSetGroup | IndicateDirectPublisherStatus,
        };

        public SubscribeRequest() { }

        [DataMember(Order = 1)]
        public MELRADEXBase.MELRADEXProgramIds SubscriberType { set; get; }

        [DataMember(Order = 2)]
        public Guid RequestorJobId { set; get; }

        /// <summary>
        /// Alias with no storage of its own; reading or writing it goes through RequestorJobId.
        /// </summary>
        public Guid RequesterJobId { set { RequestorJobId = value; } get { return RequestorJobId; } }

        [DataMember(Order = 3)]
        public Guid ComServiceId { set; get; }

        [DataMember(Order = 4)]
        public String RequestorUserId { set; get; }

        public String RequesterUserId { set { RequestorUserId = value; } get { return RequestorUserId; } }

        [DataMember(Order = 5)]
        public String RequestorMachine { set; get; }

        public String RequesterMachine { set { RequestorMachine = value; } get { return RequestorMachine; } }

        [DataMember(Order = 6)]
        public String RequestorSID { set; get; }

        public String RequesterSID { set { RequestorSID = value; } get { return RequestorSID; } }

        [DataMember(Order = 7)]
        public String RequestorGroups { set; get; }

        public String RequesterGroups { set { RequestorGroups = value; } get { return RequestorGroups; } }

        [DataMember(Order = 8)]
        public StatusDetailFlags DetailsNeeded { set; get; }

        [DataMember(Order = 9)]
        public Guid JobId { set; get; }

        [DataMember(Order = 10)]
        public Guid DBGuid { set; get; }

        [DataMember(Order = 11)]
        public bool ViaServiceBus { set; get; }

        [DataMember(Order = 12)]
        public String ClientMachine { set; get; }

        [DataMember(Order = 13)]
        public Int32 ClientVersion { set; get; }

        [DataMember(Order = 14)]
        public Guid RequestId { set; get; }

        [DataMember(Order = 15)]
        public String CommandText { set; get;}

        /// <summary>
        /// Group names are never written to the log. Only (none), (present) or (some) is shown,
        /// depending on whether the text is empty or contains ADMIN in any case.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sbText = new StringBuilder(2048);

            sbText.Append("SubscribeRequest ");
            sbText.AppendFormat("SubScriberType={0}, DetailsNeeded={1}, ViaServiceBus={2}", SubscriberType.ToString(), DetailsNeeded.ToString(), ViaServiceBus);
            sbText.Append(Environment.NewLine);

            sbText.AppendFormat("    RequesterJobId={0}, ComServiceId={1}", RequesterJobId.ToString(), ComServiceId.ToString());
            sbText.Append(Environment.NewLine);

            sbText.AppendFormat("    JobId={0}, DBGuid={1}", JobId.ToString(), DBGuid.ToString());
            sbText.Append(Environment.NewLine);

            sbText.AppendFormat("    RequesterUserId={0}, RequesterMachine={1}, RequesterSID={2}",RequesterUserId, RequesterMachine, RequesterSID);
            sbText.Append(Environment.NewLine);

            sbText.AppendFormat("    CommandText={0}", CommandText);
            sbText.AppendFormat(", RequestId={0}", RequestId);

            sbText.Append(Environment.NewLine);
            // ClientVersion is printed in hex. For example, 0x5F is shown for 95.
            sbText.AppendFormat("    ClientMachine={0}, ClientVersion=0x{1:x}", ClientMachine, ClientVersion);
            // A null RequesterGroups is treated as empty, so the ToUpperInvariant call on the next
            // branch is only reached when the text is non-null.
            if ((RequesterGroups ?? String.Empty).Length == 0)
                sbText.Append(", RequesterGroups=(none)");
            else if (RequesterGroups.ToUpperInvariant().Contains("ADMIN"))
                sbText.Append(", RequesterGroups=(present)");
            else
                sbText.Append(", RequesterGroups=(some)");
            return sbText.ToString();
        }

        /// <summary>
        /// Shallow copy that gets a new RequestId, so the copy can be tracked as a separate
        /// request. String and flag values are shared with the original.
        /// </summary>
        public SubscribeRequest Clone()
        {
            SubscribeRequest CloneReq = (SubscribeRequest)this.MemberwiseClone();
            CloneReq.RequestId = Guid.NewGuid();
            return CloneReq;
        }
    }
}
