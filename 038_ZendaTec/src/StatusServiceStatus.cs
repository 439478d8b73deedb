using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Status snapshot a status service returns from GetServiceStatus and CallbackGetServiceStatus.
    /// DataMember Order values fix the wire order, so new members must take a higher Order and
    /// existing ones must keep theirs.
    /// </summary>
    [Serializable]
    [DataContract]
    public class StatusServiceStatus
    {
        [DataMember(Order = 1)]
        public String ServiceVersionString { set; get; }
        [DataMember(Order = 2)]
        public Int32 ServiceVersion { set; get; }
        [DataMember(Order = 3)]
        public Int32 ServiceRelease { set; get; }

        DateTime _CurrentUTCTime;
        [DataMember(Order = 4)]
        public DateTime CurrentUTCTime
        {
            // The kind is forced to Unspecified so serialization sends the clock value unchanged,
            // with no UTC or local conversion on either side.
            set { _CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
            get { return _CurrentUTCTime; }
        }

        DateTime _DBDateZero;
        [DataMember(Order = 5)]
        public DateTime DBDateZero
        {
            // Same rule as CurrentUTCTime: the kind is dropped so the value arrives as it was set.
            set { _DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
            get { return _DBDateZero; }
        }

        [DataMember(Order = 6)]
        public Int32 TimeZoneUtcOffset { set; get; }

        DateTime _ServiceStartTime;
        [DataMember(Order = 7)]
        public DateTime ServiceStartTime
        {
            // Same rule as CurrentUTCTime: the kind is dropped so the value arrives as it was set.
            set { _ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); }
            get { return _ServiceStartTime; }
        }

        [DataMember(Order = 8)]
        public String StatusMessage { set; get; }
        [DataMember(Order = 9)]
        public Status_Flags Flags { set; get; }

        /// <summary>
        /// All three dates start at SPIBase.DBDateZero rather than DateTime.MinValue, so an unset
        /// value compares equal to the DB zero date.
        /// </summary>
        public StatusServiceStatus()
        {
            CurrentUTCTime = MELRADEXBase.DBDateZero;
            DBDateZero = MELRADEXBase.DBDateZero;
            ServiceStartTime = MELRADEXBase.DBDateZero;
        }

        /// <summary>
        /// Values for Flags.
        /// </summary>
        [System.Flags]
        public enum Status_Flags : int
        {
            /// <summary>
            /// Bit values, so they can be combined. For example, 1 | 4 = 5 means the client must
            /// upgrade and also exchange a license.
            /// </summary>
            None = 0,
            ClientMustUpgrade = 1,              /* Client must upgrade to latest version prior to connecting. */
            ClientUpgradeRecommended = 2,       /* Client is below version, but may still connect. */
            NeedLicenseExchange = 4,            /* Service needs client to exchange specific software license with Service. */
            SchedulerBusy = 8,                  /* Asked with the request: is the scheduler busy. */
            ServerStatusLocked = 16,            /* Asked with the request: the server's status under its lock. */
            ProfileStatusClientIsStarted = 32,  /* The client's profile status client is started. */

            refreshNone = None,
        }

        [DataMember(Order = 10)]
        public Int32 JobRequestDelay { get; set; }

        /// <summary>
        /// Values used when the service configuration is sent from another service during the JobRequestMergeConfig operation.
        /// </summary>
        [System.Flags]
        public enum MergeConfig_Options : int
        {
            /// <summary>
            /// Bit values passed as the Int32 Options argument of MergeConfig and
            /// MergeConfigCallback.
            /// </summary>
            None = 0,
            PartialConfig = 1,
            StartConfig = 2,

            // Names the status service tests: a packet that more parts follow, and the first
            // packet of a configuration that resets what was saved before.
            PartialPacket = PartialConfig,
            PartialPacketReset = StartConfig,
        }

        /// <summary>
        /// Multi-line text for logs. StatusMessage is appended only when it is non-empty, and null
        /// counts as empty.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sbText = new StringBuilder(1024);
            sbText.AppendFormat("StatusServiceStatus ServiceVersionString={0}, ServiceVersion={1}, ServiceRelease={2}, "
                + "ServiceStartTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}",
                ServiceVersionString, ServiceVersion, ServiceRelease,
                ServiceStartTime.ToLocalTime());
            sbText.Append(Environment.NewLine);
            // CurrentUTCTime is shown both raw and after ToLocalTime. Because its kind is
            // Unspecified, ToLocalTime treats it as UTC.
            sbText.AppendFormat("    CurrentUTCTime={0:yyyy-MM-dd HH:mm:ss}, "
                + ".ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, DBDateZero={2:yyyy-MM-dd HH:mm:ss}, "
                + "TimeZoneUtcOffset={3}",
                CurrentUTCTime,
                CurrentUTCTime.ToLocalTime(), DBDateZero,
                TimeZoneUtcOffset);
            sbText.Append(Environment.NewLine);
            sbText.AppendFormat("    JobRequestDelay={0:n0}, Flags={1}",
                JobRequestDelay, Flags.ToString());

            if ((StatusMessage ?? String.Empty).Length > 0)
            {
                sbText.Append(Environment.NewLine);
                sbText.Append("    StatusMessage=");
                sbText.Append(StatusMessage);
            }

            return sbText.ToString();
        }
    }
}
