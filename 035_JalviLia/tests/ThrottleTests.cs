using System;
using System.Diagnostics;
using System.IO;
using System.ServiceModel.Channels;
using System.Text;
using System.Threading;
using System.Xml;
using JalviLia;
using LandaRia;
using Xunit;
using BufferManager = System.ServiceModel.Channels.BufferManager;

// The throttle is one shared instance and some tests measure delays: run them one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace JalviLia.Tests
{
	public class ThrottleTests
	{
		const string Rm = "http://schemas.xmlsoap.org/ws/2005/02/rm";
		static readonly MessageVersion Version = MessageVersion.Soap12WSAddressing10;
		static readonly MELRADEXBase Base = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.MELRADEX, "1.0.0.0", "1.0.0.0");
		static readonly BufferManager Buffers = BufferManager.CreateBufferManager(0, int.MaxValue);
		static readonly MessageEncoder Plain = new TextElement().CreateMessageEncoderFactory().Encoder;

		// The text encoding as .NET has it. Mono's buffered WriteMessage returns the whole buffer (maxMessageSize
		// bytes) instead of the message, so this one writes through Mono's stream path into a buffer.
		class TextElement : MessageEncodingBindingElement
		{
			public override MessageVersion MessageVersion { get { return Version; } set { } }
			public override BindingElement Clone() { return new TextElement(); }
			public override MessageEncoderFactory CreateMessageEncoderFactory() { return new Factory(); }

			class Factory : MessageEncoderFactory
			{
				readonly MessageEncoder m_Encoder = new Encoder();
				public override MessageEncoder Encoder { get { return m_Encoder; } }
				public override MessageVersion MessageVersion { get { return Version; } }
			}

			class Encoder : MessageEncoder
			{
				readonly MessageEncoder Inner = new TextMessageEncodingBindingElement(Version, Encoding.UTF8).CreateMessageEncoderFactory().Encoder;
				public override string ContentType { get { return Inner.ContentType; } }
				public override string MediaType { get { return Inner.MediaType; } }
				public override MessageVersion MessageVersion { get { return Version; } }
				public override Message ReadMessage(ArraySegment<byte> buffer, BufferManager bufferManager, string contentType) { return Inner.ReadMessage(buffer, bufferManager, contentType); }
				public override Message ReadMessage(Stream stream, int maxSizeOfHeaders, string contentType) { return Inner.ReadMessage(stream, maxSizeOfHeaders, contentType); }
				public override void WriteMessage(Message message, Stream stream) { Inner.WriteMessage(message, stream); }
				public override ArraySegment<byte> WriteMessage(Message message, int maxMessageSize, BufferManager bufferManager, int messageOffset)
				{
					var ms = new MemoryStream();
					Inner.WriteMessage(message, ms);
					byte[] Buffer = bufferManager.TakeBuffer(messageOffset + (int)ms.Length);
					Array.Copy(ms.GetBuffer(), 0, Buffer, messageOffset, ms.Length);
					return new ArraySegment<byte>(Buffer, messageOffset, (int)ms.Length);
				}
			}
		}

		// A binding element as the service host builds it (027 MELRADEXServiceBase): the message encoding wrapped.
		static CountingEncoderBindingElement NewElement(string Authority)
		{
			return new CountingEncoderBindingElement(Base, new TextElement(), Authority, "MELRADEXFileIO", int.MaxValue);
		}

		static MessageEncoder NewEncoder(string Authority = "localhost:808")
		{
			return NewElement(Authority).CreateMessageEncoderFactory().Encoder;
		}

		// Bytes on the wire as the throttle counts them: one 114-byte header per started 1460-byte segment.
		static long Load(long Bytes)
		{
			return ((Bytes - 1) / 1460 + 1) * 114 + Bytes;
		}

		static Message NewMessage(int BodyChars, params object[] Headers)
		{
			Message m = BodyChars < 0 ? Message.CreateMessage(Version, "urn:test") : Message.CreateMessage(Version, "urn:test", new string('x', BodyChars));
			for (int i = 0; i < Headers.Length; i += 2)
			{
				if (Headers[i + 1] is MessageHeader h)
					m.Headers.Add(h);
				else
					m.Headers.Add(MessageHeader.CreateHeader((string)Headers[i], "MELRADEX", Headers[i + 1]));
			}
			return m;
		}

		static ZendaTec.TransmissionStatistics Endpoint(string Machine, out double Current, out double Max)
		{
			Current = 0; Max = 0;
			return SPIThrottle.cSPIThrottle.StatisticsForEndpoint(Machine, ref Current, ref Max);
		}

		static double TimedWrite(MessageEncoder Encoder, Message Message)
		{
			var sw = Stopwatch.StartNew();
			Encoder.WriteMessage(Message, int.MaxValue, Buffers);
			return sw.Elapsed.TotalMilliseconds;
		}

		[Fact]
		public void WriteMessage_CountsEncodedBytesWithTcpOverheadForJobTaskEndpointAndSystem()
		{
			var Encoder = NewEncoder();
			Guid JobId = Guid.NewGuid(), TaskId = Guid.NewGuid();
			long SystemBefore = SPIThrottle.cSPIThrottle.StatisticsForJob(Guid.Empty).WriteEncodedBytes;

			ArraySegment<byte> Buffer = Encoder.WriteMessage(NewMessage(3000, "JobId", JobId, "TaskId", TaskId, "DestMachine", "WriteHost"), int.MaxValue, Buffers);

			Assert.True(Buffer.Count > 3000);
			var Job = SPIThrottle.cSPIThrottle.StatisticsForJob(JobId);
			Assert.Equal(1, Job.WriteCount);
			Assert.Equal(Load(Buffer.Count), Job.WriteEncodedBytes);
			Assert.Equal(Load(Buffer.Count), SPIThrottle.cSPIThrottle.StatisticsForTask(TaskId, JobId).WriteEncodedBytes);
			Assert.Equal(Load(Buffer.Count), Endpoint("writehost", out _, out _).WriteEncodedBytes);
			Assert.Equal(Load(Buffer.Count), SPIThrottle.cSPIThrottle.StatisticsForJob(Guid.Empty).WriteEncodedBytes - SystemBefore);
		}

		[Fact]
		public void ReadMessage_CountsReadBytesUnderTaskIdRAndSourceMachine()
		{
			var Encoder = NewEncoder();
			Guid JobId = Guid.NewGuid(), TaskId = Guid.NewGuid();
			ArraySegment<byte> Wire = Plain.WriteMessage(NewMessage(2000, "JobId", JobId, "TaskIdR", TaskId, "SourceMachine", "READHOST"), int.MaxValue, Buffers);
			int WireBytes = Wire.Count;

			Message Read = Encoder.ReadMessage(Wire, Buffers, Plain.ContentType);

			Assert.Equal(new string('x', 2000), Read.GetBody<string>());
			var Job = SPIThrottle.cSPIThrottle.StatisticsForJob(JobId);
			Assert.Equal(1, Job.ReadCount);
			Assert.Equal(Load(WireBytes), Job.ReadEncodedBytes);
			Assert.Equal(Load(WireBytes), SPIThrottle.cSPIThrottle.StatisticsForTask(TaskId, JobId).ReadEncodedBytes);
			Assert.Equal(Load(WireBytes), Endpoint("READHOST", out _, out _).ReadEncodedBytes);
		}

		[Fact]
		public void EmptyMessage_IsCountedForTheJobButNotForItsEndpoint()
		{
			var Encoder = NewEncoder();
			Guid JobId = Guid.NewGuid();

			Encoder.WriteMessage(NewMessage(-1, "JobId", JobId, "DestMachine", "ACKHOST"), int.MaxValue, Buffers);

			Assert.Equal(1, SPIThrottle.cSPIThrottle.StatisticsForJob(JobId).WriteCount);
			Assert.Equal(0, Endpoint("ACKHOST", out _, out _).WriteCount);
		}

		[Fact]
		public void StreamedWrite_PassesBytesThroughAndCountsThemForTheBindingsMachine()
		{
			var Encoder = NewEncoder("streamhost:808");
			var Expected = new MemoryStream();
			Plain.WriteMessage(NewMessage(5000), Expected);
			var Stream = new MemoryStream();

			Encoder.WriteMessage(NewMessage(5000), Stream);

			Assert.Equal(Expected.ToArray(), Stream.ToArray());
			var Stats = Endpoint("STREAMHOST", out _, out _);
			Assert.Equal(Stream.Length, Stats.WriteDataBytes);
			Assert.True(Stats.WriteEncodedBytes >= Load(Stream.Length));
		}

		[Fact]
		public void ReadMessage_OfAMalformedBufferFailsInsteadOfReturningNoMessage()
		{
			var Encoder = NewEncoder();
			byte[] Bytes = Encoding.UTF8.GetBytes("<not a soap envelope");

			Assert.ThrowsAny<Exception>(() => Encoder.ReadMessage(new ArraySegment<byte>(Bytes), Buffers, Plain.ContentType));
		}

		class BrokenStream : MemoryStream
		{
			public override void Write(byte[] buffer, int offset, int count) { throw new IOException("connection dropped"); }
		}

		[Fact]
		public void StreamedWrite_ThatFailsIsReportedToTheCaller()
		{
			var Encoder = NewEncoder("streamhost:808");

			Assert.Throws<IOException>(() => Encoder.WriteMessage(NewMessage(5000), new BrokenStream()));
		}

		[Fact]
		public void CountingStream_ReadPassesDataThroughAndCountsEveryByte()
		{
			var Data = new byte[10000];
			new Random(3).NextBytes(Data);
			var Counting = new CountingStream(NewElement("localhost:808"), new MemoryStream(Data), Guid.Empty, Guid.Empty, "LOCALHOST");
			var Out = new MemoryStream();
			var Chunk = new byte[777];
			int n;

			while ((n = Counting.Read(Chunk, 0, Chunk.Length)) > 0)
				Out.Write(Chunk, 0, n);

			Assert.Equal(Data, Out.ToArray());
			Assert.Equal(Data.Length, Counting.BytesReadFromStream);
		}

		[Fact]
		public void EndpointLimit_DelaysTheNextWriteByTheTimeTheLastOneTakesAtTheLimit()
		{
			var Encoder = NewEncoder();
			SPIThrottle.cSPIThrottle.SaveConnectionInfo("LimitHost", 20.0, 0.0);

			Encoder.WriteMessage(NewMessage(2000, "DestMachine", "LIMITHOST"), int.MaxValue, Buffers);
			long FirstBytes = Endpoint("LIMITHOST", out _, out _).WriteEncodedBytes;
			double Delayed = TimedWrite(Encoder, NewMessage(2000, "DestMachine", "LIMITHOST"));
			TimedWrite(Encoder, NewMessage(2000, "DestMachine", "FREEHOST"));
			double Free = TimedWrite(Encoder, NewMessage(2000, "DestMachine", "FREEHOST"));

			// 20 bytes/ms: the first write's bytes take FirstBytes / 20 ms.
			Assert.True(Delayed >= FirstBytes / 20.0 * 0.8, $"Delayed={Delayed}, expected about {FirstBytes / 20.0}");
			Assert.True(Free < FirstBytes / 20.0 / 2, $"Free={Free}");
		}

		[Fact]
		public void JobLimit_DelaysTheJobsWrites()
		{
			var Encoder = NewEncoder();
			Guid JobId = Guid.NewGuid();
			SPIThrottle.cSPIThrottle.SaveJobInfo(JobId, "Job 1", 20.0, 0.0);

			Encoder.WriteMessage(NewMessage(2000, "JobId", JobId), int.MaxValue, Buffers);
			long FirstBytes = SPIThrottle.cSPIThrottle.StatisticsForJob(JobId).WriteEncodedBytes;
			double Delayed = TimedWrite(Encoder, NewMessage(2000, "JobId", JobId));

			Assert.True(Delayed >= FirstBytes / 20.0 * 0.8, $"Delayed={Delayed}, expected about {FirstBytes / 20.0}");
		}

		[Fact]
		public void Delay_IsCappedAt1500Milliseconds()
		{
			var Encoder = NewEncoder();
			SPIThrottle.cSPIThrottle.SaveConnectionInfo("SLOWHOST", 1.0, 0.0);

			Encoder.WriteMessage(NewMessage(5000, "DestMachine", "SLOWHOST"), int.MaxValue, Buffers);
			double Delayed = TimedWrite(Encoder, NewMessage(5000, "DestMachine", "SLOWHOST"));

			// Over 5,000 bytes at 1 byte/ms would be over 5 s.
			Assert.InRange(Delayed, 1400.0, 3000.0);
		}

		// A WS-ReliableMessaging header written with the given prefix, as the throttle reads it.
		class RmHeader : MessageHeader
		{
			readonly string m_Prefix, m_Name;
			readonly Action<XmlDictionaryWriter> m_Contents;
			public RmHeader(string Prefix, string Name, Action<XmlDictionaryWriter> Contents) { m_Prefix = Prefix; m_Name = Name; m_Contents = Contents; }
			public override string Name { get { return m_Name; } }
			public override string Namespace { get { return Rm; } }
			protected override void OnWriteStartHeader(XmlDictionaryWriter writer, MessageVersion messageVersion)
			{
				writer.WriteStartElement(m_Prefix, m_Name, Rm);
			}
			protected override void OnWriteHeaderContents(XmlDictionaryWriter writer, MessageVersion messageVersion) { m_Contents(writer); }
		}

		static MessageHeader Sequence(string Session, long Number)
		{
			return new RmHeader("", "Sequence", w => { w.WriteElementString("Identifier", Rm, Session); w.WriteElementString("MessageNumber", Rm, Number.ToString()); });
		}

		static MessageHeader Ack(string Session, long Lower, long Upper)
		{
			return new RmHeader("r", "SequenceAcknowledgement", w =>
			{
				w.WriteElementString("r", "Identifier", Rm, Session);
				w.WriteStartElement("r", "AcknowledgementRange", Rm);
				w.WriteAttributeString("Lower", Lower.ToString());
				w.WriteAttributeString("Upper", Upper.ToString());
				w.WriteEndElement();
			});
		}

		// Writes a large sequenced message to Machine, waits, then reads the acknowledgement from it.
		static double MeasureRoundTrip(string Machine, string AckSession, out long TimedBytes, out long AckBytes)
		{
			var Encoder = NewEncoder();
			SPIThrottle.cSPIThrottle.SaveConnectionInfo(Machine, 0.0, 0.5);
			Encoder.WriteMessage(NewMessage(50000, "DestMachine", Machine, "Sequence", Sequence("urn:uuid:s1", 8)), int.MaxValue, Buffers);
			TimedBytes = Endpoint(Machine, out _, out _).WriteEncodedBytes;
			var Wire = Plain.WriteMessage(NewMessage(10, "SourceMachine", Machine, "Ack", Ack(AckSession, 1, 10)), int.MaxValue, Buffers);
			AckBytes = Load(Wire.Count);
			var sw = Stopwatch.StartNew();
			Thread.Sleep(50);
			Encoder.ReadMessage(Wire, Buffers, Plain.ContentType);
			return sw.Elapsed.TotalMilliseconds;
		}

		[Fact]
		public void AcknowledgedTimedMessage_SetsTheEndpointsMeasuredMaximumRate()
		{
			long TimedBytes, AckBytes;
			MeasureRoundTrip("TIMEDHOST", "urn:uuid:s1", out TimedBytes, out AckBytes);

			Endpoint("TIMEDHOST", out _, out double Max);

			// Acks up to 10 for timed message 8 cover three messages of its size, plus the ack read; at least 50 ms passed.
			Assert.True(Max > 0.0);
			Assert.True(Max <= (TimedBytes * 3 + AckBytes) / 50.0, $"Max={Max}");
		}

		[Fact]
		public void AckBelowTheTimedMessage_KeepsTheTimingForTheCoveringAck()
		{
			var Encoder = NewEncoder();
			SPIThrottle.cSPIThrottle.SaveConnectionInfo("LATEACKHOST", 0.0, 0.5);
			Encoder.WriteMessage(NewMessage(50000, "DestMachine", "LATEACKHOST", "Sequence", Sequence("urn:uuid:s1", 8)), int.MaxValue, Buffers);

			foreach (long Upper in new long[] { 5, 10 })
				Encoder.ReadMessage(Plain.WriteMessage(NewMessage(10, "SourceMachine", "LATEACKHOST", "Ack", Ack("urn:uuid:s1", 1, Upper)), int.MaxValue, Buffers), Buffers, Plain.ContentType);

			Endpoint("LATEACKHOST", out _, out double Max);
			Assert.True(Max > 0.0);
		}

		[Fact]
		public void TimingWhoseSessionNeverAcks_GivesWayToANewTimingAfterItsScope()
		{
			var Encoder = NewEncoder();
			SPIThrottle.cSPIThrottle.SaveConnectionInfo("LOSTACKHOST", 0.0, 0.5);
			Encoder.WriteMessage(NewMessage(50000, "DestMachine", "LOSTACKHOST", "Sequence", Sequence("urn:uuid:lost", 8)), int.MaxValue, Buffers);
			Thread.Sleep(1100);
			Encoder.ReadMessage(Plain.WriteMessage(NewMessage(10, "SourceMachine", "LOSTACKHOST", "Ack", Ack("urn:uuid:s2", 1, 1)), int.MaxValue, Buffers), Buffers, Plain.ContentType);

			Encoder.WriteMessage(NewMessage(50000, "DestMachine", "LOSTACKHOST", "Sequence", Sequence("urn:uuid:s2", 2)), int.MaxValue, Buffers);
			Encoder.ReadMessage(Plain.WriteMessage(NewMessage(10, "SourceMachine", "LOSTACKHOST", "Ack", Ack("urn:uuid:s2", 1, 2)), int.MaxValue, Buffers), Buffers, Plain.ContentType);

			Endpoint("LOSTACKHOST", out _, out double Max);
			Assert.True(Max > 0.0);
		}

		[Fact]
		public void AcknowledgementOfAnotherSession_LeavesTheRateUnmeasured()
		{
			long TimedBytes, AckBytes;
			MeasureRoundTrip("OTHERHOST", "urn:uuid:other", out TimedBytes, out AckBytes);

			Endpoint("OTHERHOST", out _, out double Max);

			Assert.Equal(0.0, Max);
		}
	}
}
