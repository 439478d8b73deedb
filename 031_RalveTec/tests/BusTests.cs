using System;
using System.Collections.Generic;
using LandaRia;
using RalveTec;
using Xunit;
using ZendaTec;

// The buses relay through static delegates and one shared MELRADEXBase: run the tests one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RalveTec.Tests
{
	public class BusTests
	{
		static readonly MELRADEXBase Base = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.MELRADEX, "1.0.0.0", "1.0.0.0");

		static BusTests()
		{
			// As the agent service starts it (003 SPIComService.OnStart): the bus takes the service's base object.
			new ServiceBus(Base);
		}

		// 001's status service hands the trace settings to the file I/O and journal services in the same process.
		[Fact]
		public void TraceRequestReachesIOAndJournalServicesAsCopiesKeepingCallersIdAndTaskId()
		{
			var Seen = new List<RequestTrace>();
			var JrnlReply = new MELRADEXExceptionData();
			SPIIOBus.ptrExecuteRequest = r => { Seen.Add(r); Base.LogTaskId = "FileIOService"; return null; };
			MELRADEXJrnlBus.ptrExecuteRequest = r => { Seen.Add(r); Base.LogTaskId = "JournalService"; return JrnlReply; };
			var Request = new RequestTrace { RequestId = Guid.NewGuid(), RequestType = RequestTrace.RequestTypes.Request_StartNewLogging };
			Base.LogTaskId = "StatusService";

			Assert.Null(SPIIOBus.ExecuteRequest(Request));
			Assert.Same(JrnlReply, MELRADEXJrnlBus.ExecuteRequest(Request));

			Assert.Equal("StatusService", Base.LogTaskId);
			Assert.Equal(2, Seen.Count);
			foreach (var r in Seen) {
				Assert.NotSame(Request, r);
				Assert.Equal(Request.RequestId, r.RequestId);
				Assert.Equal(RequestTrace.RequestTypes.Request_StartNewLogging, r.RequestType);
			}
		}

		// A request that came over the bus is marked so the service makes its own ids and output names;
		// the caller's object is never marked.
		[Fact]
		public void RequestsAreMarkedViaServiceBusOnTheCopyOnly()
		{
			SubscribeRequest GotSubscribe = null;
			MELRADEXStatusBus.ptrSubscribe = r => { GotSubscribe = r; return null; };
			var Subscribe = new SubscribeRequest { RequestId = Guid.NewGuid() };
			MELRADEXStatusBus.Subscribe(Subscribe);
			Assert.True(GotSubscribe.ViaServiceBus);
			Assert.False(Subscribe.ViaServiceBus);
			Assert.Equal(Subscribe.RequestId, GotSubscribe.RequestId);

			RequestMonitor GotMonitor = null;
			MELRADEXJrnlBus.ptrQueueRequest = r => { GotMonitor = r; return null; };
			var Monitor = new RequestMonitor();
			MELRADEXJrnlBus.QueueRequest(Monitor);
			Assert.True(GotMonitor.ViaServiceBus);
			Assert.False(Monitor.ViaServiceBus);
			// The journal's callback path passes the request's own flag on.
			MELRADEXJrnlBus.CallbackJrnl.CallbackQueueRequest(Monitor);
			Assert.False(GotMonitor.ViaServiceBus);

			FileTaskRequest GotTask = null;
			SPIIOBus.ptrFileIORequest = r => { GotTask = r; };
			var Task = new FileTaskRequest { RequestId = Guid.NewGuid() };
			SPIIOBus.FileIORequest(Task);
			Assert.True(GotTask.ViaServiceBus);
			Assert.False(Task.ViaServiceBus);
			Assert.Equal(Task.RequestId, GotTask.RequestId);
		}

		// A lookup of a service's operation context answers null while no service has registered one.
		[Fact]
		public void OperationContextLookupIsNullUntilAServiceRegisters()
		{
			MELRADEXJrnlBus.ptrGetJournalOperationContext = null;
			Assert.Null(MELRADEXJrnlBus.GetJournalOperationContext("WS1"));
			string Asked = null;
			MELRADEXJrnlBus.ptrGetJournalOperationContext = m => { Asked = m; return null; };
			MELRADEXJrnlBus.GetJournalOperationContext("WS1");
			Assert.Equal("WS1", Asked);
		}
	}
}
