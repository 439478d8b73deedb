/*
 * Returns the outcome of a monitor request as a data contract. It echoes the request id, job,
 * request type, relation and root, holds a read-journal count, and sets ExData when the request
 * failed.
 */
using System;
using System.Text;
using System.Runtime.Serialization;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Used to return ResponseToRequest results to various Monitoring client requests.
    /// </summary>
    [DataContract]
    public class ResponseToRequest
    {
        [DataMember(Order = 1)]
        public Guid RequestId { get; set; }
        [DataMember(Order = 2)]
        public Guid JobId { get; set; }
        [DataMember(Order = 3)]
        public Guid ComServiceId { get; set; }
        /// <summary>
        /// Uses RequestMonitor.RequestTypes, so a response names its request with the same values
        /// the request enum defines.
        /// </summary>
        [DataMember(Order = 4)]
        public RequestMonitor.RequestTypes RequestType { get; set; }
        [DataMember(Order = 5)]
        public Int32 RelationId { get; set; }
        [DataMember(Order = 6)]
        public Int32 RootIndex { get; set; }
        [DataMember(Order = 7)]
        public MELRADEXExceptionData ExData { get; set; }
        [DataMember(Order = 8)]
        public long VolumeId { get; set; }
        /// <summary>
        /// A public field rather than a property; DataMember still serializes it as member 9.
        /// </summary>
        [DataMember(Order = 9)]
        public Int32 ReadJournalCount;

        public override string ToString()
        {
            StringBuilder sb = new(4096);
            sb.AppendFormat("ResponseToRequest JobId={0}, RequestType={1}, RelationId={2}, RootIndex={3}",
                JobId.ToString(), RequestType.ToString(), RelationId, RootIndex);
            sb.Append(Environment.NewLine);
            sb.AppendFormat("    RequestId={0}, ComServiceId={1}, VolumeId={2:n0}", RequestId.ToString(), ComServiceId.ToString(), VolumeId);
            sb.AppendFormat(", ReadJournalCount={0:n0}", ReadJournalCount);
            // A non-null ExData replaces the success marker with the exception text on a new line.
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

        public ResponseToRequest Clone()
        {
            ResponseToRequest rr = null;
            rr = (ResponseToRequest)this.MemberwiseClone();
            // ExData is cloned so the copy holds its own error data; all other members are copied
            // shallowly and RequestId is kept.
            if (ExData != null)
            {
                rr.ExData = this.ExData.Clone();
            }
            return rr;
        }
    }
}
