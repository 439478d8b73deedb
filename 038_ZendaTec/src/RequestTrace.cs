using System;
using System.Runtime.Serialization;
using ElvaVo;
using LandaRia;

namespace ZendaTec
{
	[DataContract]
	public class RequestTrace
	{
		/// <summary>
		/// Implicit sequential values, TraceStart=1 through TraceDumpWrapAndContinue=6. Inserting a
		/// member renumbers those after it.
		/// </summary>
		public enum RequestTypes : int
		{
			None = 0,
			TraceStart,
			TraceStartWrap,
			TraceStop,
			TraceSplit,
			TraceDumpWrap,
			TraceDumpWrapAndContinue,

			// Other names the programs use for the same requests (same values, so sender and
			// receiver meet).
			StartTrace = TraceStart,
			LogStart = TraceStart,
			Request_StartLogging = TraceStart,
			StartTraceWithWrapping = TraceStartWrap,
			StartWrapTrace = TraceStartWrap,
			LogStartLimit = TraceStartWrap,
			TraceStillLive = TraceStartWrap,
			TurnOn = TraceStart,
			StopTrace = TraceStop,
			TurnOff = TraceStop,
			LogStop = TraceStop,
			Request_StopLogging = TraceStop,
			LogRecycle = TraceSplit,
			Request_StartNewLogging = TraceSplit,
			LogDumpWrapClear = TraceDumpWrap,
			TraceClear = TraceDumpWrap,
			LogDumpWrap = TraceDumpWrapAndContinue,
			TraceDump = TraceDumpWrapAndContinue,
			// SyncCmd's /T choices: a plain trace (its own log starts unwrapped) and a web trace
			// (its own log wraps).
			Sync = TraceStart,
			Web = TraceStartWrap,
			// The agent's /T verbs per service (003): basic starts an unwrapped trace, full a wrapped one.
			StartTraceBasic = TraceStart,
			StartTraceFull = TraceStartWrap
		}

		/// <summary>
		/// LogDetailLevel bits the scheduler tests under these names.
		/// </summary>
		[Flags]
		public enum LogDetailTypes : int
		{
			None = 0,
			VMStat = (int)MELRADEXEnums.LogDetailLevels.Memory		// Memory statistics in the trace
		}

		[DataMember(Order = 1)]
		public Guid JobId {get; set;}
		[DataMember(Order = 2)]
		public Guid JobKey {get; set;}
		[DataMember(Order = 3)]
		public Guid ComServiceId {get; set;}
		[DataMember(Order = 4)]
		public string JobDisplayId {get; set;}
		[DataMember(Order = 5)]
		public RequestTypes RequestType {get; set;}
		[DataMember(Order = 6)]
		public MELRADEXEnums.LogDetailLevels LogDetailLevel {get; set;}
		[DataMember(Order = 7)]
		public string TraceFolder {get; set;}
		[DataMember(Order = 8)]
		public string RequestorUserId {get; set;}
		/// <summary>
		/// Forwards to the Requestor properties. These carry no DataMember, so they are not
		/// serialized.
		/// </summary>
		public string RequesterUserId { get { return RequestorUserId; } set { RequestorUserId = value; } }
        [DataMember(Order = 9)]
		public string RequestorMachine {get; set;}
		public string RequesterMachine { get {return RequestorMachine;} set {RequestorMachine = value;} }
		[DataMember(Order = 10)]
		public Guid RequestId {get; set;}
		[DataMember(Order = 11)]
		public string TraceTitle {get; set;}

        public override string ToString()
		{
			// The Title line appears only when TraceTitle is non-empty, and null counts as empty.
			// LogDetailLevel is always the last line.
			return string.Format("RequestTrace JobId={0}, RequestType={1}, JobDisplayId={2}, TraceFolder={3}" + Environment.NewLine +
				"    RequesterUserId={4}, RequesterMachine={5}, ComServiceId={6}, JobKey={7}, RequestId={8}",
				JobId.ToString(), RequestType.ToString(), JobDisplayId, TraceFolder, RequesterUserId, RequesterMachine,
				ComServiceId.ToString(), JobKey.ToString(), RequestId)
				+ ((TraceTitle ?? string.Empty).Length > 0 ? Environment.NewLine + "    Title=" + TraceTitle : "") + Environment.NewLine +
				string.Format("    LogDetailLevel={0}", LogDetailLevel.ToString());
		}

		/// <summary>
		/// Shallow copy: strings and all other values are shared with the original.
		/// </summary>
		public RequestTrace Clone()
		{
			RequestTrace rt = (RequestTrace)this.MemberwiseClone();
			// When we make a copy we want to reset the reference
			rt.RequestId = System.Guid.NewGuid();
			return rt;
		}
	}
}
