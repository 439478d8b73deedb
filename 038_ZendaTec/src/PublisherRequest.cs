/*
 * Describes a request to publish a rule set as a data contract, naming the service, the status
 * details wanted, the rule set and a request id.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using ElvaVo;
using LandaRia;

namespace ZendaTec
{
    /// <summary>
    /// Used by Publish clients to request Publication of MonitorRules.
    /// </summary>
	[DataContract]
	public class PublisherRequest
	{
		[DataMember(Order=1)]
		public Guid ComServiceId {get; set;}

		[DataMember(Order=2)]
		public SubscribeRequest.StatusDetailFlags DetailsNeeded {get; set;}

		[DataMember(Order = 3)]
		public Guid RuleSetId { get; set; }

		[DataMember(Order = 4)]
		public Guid RequestId { get; set; }

		public override string ToString()
		{
			StringBuilder sb = new(512);
			sb.Append("PublisherRequest ");
			sb.AppendFormat("DetailsNeeded={0}, ComServiceId={1}, RuleSetId={2}", DetailsNeeded.ToString(), ComServiceId.ToString(), RuleSetId);
			sb.AppendFormat(", RequestId={0}", RequestId);
			return sb.ToString();
		}

		/// <summary>
		/// The copy is shallow through MemberwiseClone, and only RequestId is replaced with a fresh
		/// Guid, so the copy counts as a separate request while every other value stays the same.
		/// </summary>
		public PublisherRequest Clone()
		{
			PublisherRequest pRequest = (PublisherRequest)this.MemberwiseClone();
			pRequest.RequestId = Guid.NewGuid();
			return pRequest;
		}

	}
}
