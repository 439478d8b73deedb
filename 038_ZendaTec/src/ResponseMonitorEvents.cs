/*
 * Returns a batch of monitor events for a job as a data contract, along with read and returned
 * record counts and a block number. ToString can leave out the per-event lines. It reports an
 * estimated ClassSize, and the real protobuf-serialized size when
 * SharedHelper.TraceSerializedSizes is set. Clone copies each event and gives the copy a new
 * RequestId.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;

namespace ZendaTec
{
	/// <summary>
	/// Used to return events to the client for a monitoring session.
	/// </summary>
	[DataContract]
	public class ResponseMonitorEvents
	{
		[DataMember(Order = 1)]
		public Guid JobId {get; set;}
		[DataMember(Order = 2)]
		public Guid ComServiceId {get; set;}
		[DataMember(Order = 3)]
		public long NumRecsRead {get; set;}
		[DataMember(Order = 4)]
		public long NumRecsReturned {get; set;}
		[DataMember(Order = 5)]
		public long NumFRNSearchRecords {get; set;}
		[DataMember(Order = 6)]
		public MonitorEvent[] Events {get; set;}
		[DataMember(Order = 7)]
		public long BlockNumber {get; set;}
		[DataMember(Order = 8)]
		public Guid RequestId {get; set;}

		public override string ToString()
		{
			return ToString(true);
		}

		public string ToString(bool IncludeEvents)
		{
			StringBuilder sb = new(4096);
			int cnt = 0;

			if (Events != null)
			{
				// cnt stays 0 when Events is null, so the header line still prints.
				cnt = Events.Count();
			}

			sb.Append(string.Format("ResponseMonitorEvents JobId={0}, Events.Count={1:n0}, NumRecsRead={2:n0}, NumRecsReturned={3:n0}" +
				Environment.NewLine + "    NumFRNSearchRecords={4:n0}, ComServiceId={5}", JobId.ToString(), cnt, NumRecsRead, NumRecsReturned,
				NumFRNSearchRecords, ComServiceId.ToString()));
			sb.AppendFormat(", BlockNumber={0:n0}", BlockNumber);

			sb.AppendFormat(", ClassSize={0:n0}", ClassSize);

			if (SharedHelper.TraceSerializedSizes)
			{
				// Measuring the size serializes the whole object once more on every call, which is
				// why a static switch controls it; that switch starts out false.
				sb.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(this));
			}

			sb.AppendFormat(", RequestId={0}", RequestId);
			if (Events != null & IncludeEvents)
			{
				foreach (MonitorEvent ev in Events)
				{
					sb.Append(Environment.NewLine);
					sb.Append("--> " + ev.ToString());
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// An estimate built from fixed per-field byte amounts plus each event's own ClassSize.
		/// With no events it gives 8 + 24 + 48 = 80.
		/// </summary>
		public int ClassSize
		{
			get
			{
				int size = 0;
				size = 0;
				size = size + 8;				// JobId
				size = size + 8 + 16;			// Events
				size = size + 6 * 8;			// NumRecsRead, NumRecsReturned, NumFRNSearchRecords, BlockNumber, RequestId
				if (Events != null)
				{
					foreach (MonitorEvent ev in Events)
					{
						size = size + ev.ClassSize;
					}
				}
				return size;
			}
		}

		public ResponseMonitorEvents Clone()
		{
			ResponseMonitorEvents re = null;
			re = (ResponseMonitorEvents)this.MemberwiseClone();
			re.RequestId = System.Guid.NewGuid();
			if (Events != null)
			{
				// A new array of cloned events keeps the copy's events apart from this response's
				// events.
				re.Events = new MonitorEvent[Events.GetUpperBound(0) + 1];
				for (int ii = 0; ii <= Events.GetUpperBound(0); ii++)
				{
					re.Events[ii] = Events[ii].Clone();
				}
			}
			return re;
		}
	}
}
