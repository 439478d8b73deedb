using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using Xunit;

namespace ZendaTec.Tests
{
    public class ZendaTecTests
    {
        // Sends a message the way WCF's DataContractSerializer does and reads it back.
        private static T ThroughDataContract<T>(T Value)
        {
            var dcs = new DataContractSerializer(typeof(T));
            using (var ms = new MemoryStream())
            {
                dcs.WriteObject(ms, Value);
                ms.Position = 0;
                return (T)dcs.ReadObject(ms);
            }
        }

        [Fact]
        public void StatusPackagesRoundTripThroughProtoBufEnvelope()
        {
            var jobId = Guid.NewGuid();
            var start = new DateTime(2024, 3, 5, 10, 20, 30, DateTimeKind.Utc);
            var pkgs = new StatusPackages
            {
                ComServiceId = Guid.NewGuid(),
                Packages = new[]
                {
                    new StatusPackage
                    {
                        PublisherMachine = "SRV1", JobId = jobId, ScheduleId = 7,
                        Flags = StatusPackage.StatusPkg_Flags.JobUsesLocking | StatusPackage.StatusPkg_Flags.SQLProtectJob,
                        StatusChange = PublisherInfo.StatusChangeFlags.JobStatus,
                        ClientMachines = new List<string> { "WS1", "WS2" },
                        JobStatus = new JobStatus { JobName = "Nightly", CurStep = 2, NumSteps = 3, JobStartTime = start },
                        JobStatistics = new JobStatistics { BytesCopied = 123456789012L },
                        ChangesPending = true,
                    }
                }
            };

            // The sender (001 MELRADEXStatus) packs StatusPackages with protobuf-net into the envelope.
            var env = new MELRADEXSerialized { Method = MELRADEXSerialized.Methods.CallbackStatusPackages, ObjectType = MELRADEXSerialized.ObjectTypes.StatusPackages };
            env.SerializeObjectWithProtoBuf(pkgs);
            Assert.Equal(20 + env.SerializedData.Length, env.ClassSize);

            var received = ThroughDataContract(env).Deserialize<StatusPackages>();

            Assert.Equal(pkgs.ComServiceId, received.ComServiceId);
            var pkg = Assert.Single(received.Packages);
            Assert.Equal("SRV1", pkg.PublisherMachine);
            Assert.Equal(jobId, pkg.JobId);
            Assert.Equal(7, pkg.ScheduleId);
            Assert.Equal(StatusPackage.StatusPkg_Flags.JobUsesLocking | StatusPackage.StatusPkg_Flags.SQLProtectJob, pkg.Flags);
            Assert.Equal(PublisherInfo.StatusChangeFlags.JobStatus, pkg.StatusChange);
            Assert.Equal(new[] { "WS1", "WS2" }, pkg.ClientMachines);
            Assert.Equal("Nightly", pkg.JobStatus.JobName);
            Assert.Equal(2, pkg.JobStatus.CurStep);
            // The setter drops the Kind, so the time comes back with the same ticks as Unspecified.
            Assert.Equal(start.Ticks, pkg.JobStatus.JobStartTime.Ticks);
            Assert.Equal(DateTimeKind.Unspecified, pkg.JobStatus.JobStartTime.Kind);
            Assert.Equal(123456789012L, pkg.JobStatistics.BytesCopied);
            // ChangesPending is no data member and is not sent.
            Assert.False(pkg.ChangesPending);
        }

        [Fact]
        public void MoveStatusSendsWhatFitsAndKeepsTheRestFlagged()
        {
            var pkg = new StatusPackage
            {
                PublisherMachine = "SRV1",
                StatusChange = PublisherInfo.StatusChangeFlags.JobStatistics | PublisherInfo.StatusChangeFlags.JobStatus,
                JobStatistics = new JobStatistics { FilesAdded = 5 },
                JobStatus = new JobStatus { JobName = new string('x', 4000) },
            };
            var header = new StatusPackage { PublisherMachine = "SRV1" }.ClassSize;

            // Room for the header and the statistics, but not for the big job status.
            var moved = pkg.MoveStatus(header + pkg.JobStatistics.ClassSize + 100);

            Assert.NotNull(moved.JobStatistics);
            Assert.Null(moved.JobStatus);
            Assert.Equal(PublisherInfo.StatusChangeFlags.JobStatistics, moved.StatusChange);
            Assert.Null(pkg.JobStatistics);
            Assert.NotNull(pkg.JobStatus);
            Assert.Equal(PublisherInfo.StatusChangeFlags.JobStatus, pkg.StatusChange);
            Assert.True(pkg.ChangesPending);

            // The next call with a large budget takes the rest and leaves nothing pending.
            var rest = pkg.MoveStatus(1000000);
            Assert.NotNull(rest.JobStatus);
            Assert.False(pkg.ChangesPending);
            Assert.Null(pkg.JobStatus);
        }

        [Fact]
        public void AlertQueryAndAlertsCrossTheWireAndCloneDeep()
        {
            var cmd = new CommandRequest
            {
                CommandType = CommandRequest.CommandTypes.StatusAlertQuery,
                StatusAlertQuery = new StatusAlertQuery
                {
                    Flags = StatusAlertQuery.StatusAlertQuery_Flags.Resolved | StatusAlertQuery.StatusAlertQuery_Flags.Only_TimeLessThanOrEqual,
                    LowEventTime = new DateTime(2024, 1, 1),
                    HighEventTime = new DateTime(2024, 2, 1),
                    AlertTypes = new List<ElvaVo.MFTEnums.AlertFilter_FilterTypes> { ElvaVo.MFTEnums.AlertFilter_FilterTypes.JobFail },
                },
                StatusAlerts = new List<StatusAlert> { new StatusAlert { AlertId = 11, Message = "failed", DestNodeId = 42, IsResolved = true } },
            };

            var received = ThroughDataContract(cmd);
            Assert.Equal(cmd.StatusAlertQuery.Flags, received.StatusAlertQuery.Flags);
            Assert.Equal(new DateTime(2024, 2, 1), received.StatusAlertQuery.HighEventTime);
            Assert.Equal(ElvaVo.MFTEnums.AlertFilter_FilterTypes.JobFail, Assert.Single(received.StatusAlertQuery.AlertTypes));
            var alert = Assert.Single(received.StatusAlerts);
            Assert.Equal(11, alert.AlertId);
            Assert.Equal(42, alert.DestNodeId);
            Assert.Equal("failed", alert.Message);

            // A clone's alerts and query can be changed without touching the original.
            var copy = cmd.Clone();
            copy.StatusAlerts[0].Message = "changed";
            copy.StatusAlertQuery.AlertTypes.Clear();
            Assert.Equal("failed", cmd.StatusAlerts[0].Message);
            Assert.Single(cmd.StatusAlertQuery.AlertTypes);
        }

        [Fact]
        public void ActionPathKeepsUpperServerNameAfterDeserializing()
        {
            var ap = new ActionPath { ComServerName = "srv-a" };
            Assert.Equal("SRV-A", ap.ComServerNameUpper);

            var received = ThroughDataContract(ap);
            Assert.Equal("SRV-A", received.ComServerNameUpper);

            var cloned = received.Clone();
            cloned.ComServerName = null;
            Assert.Null(cloned.ComServerNameUpper);
            Assert.Equal("SRV-A", received.ComServerNameUpper);
        }

        [Fact]
        public void ClonedRequestQueuesBesideItsSource()
        {
            // The journal work queue (020) is a SortedList keyed by RequestKeyValue.
            var source = new FileTaskRequest { WhenToProcess = new DateTime(2024, 3, 5, 10, 0, 0) };
            var clone = source.Clone(false, true, false);
            var queue = new SortedList<FileTaskRequest.RequestKey, FileTaskRequest>();
            queue.Add(source.RequestKeyValue, source);
            queue.Add(clone.RequestKeyValue, clone);

            Assert.Same(source, queue[source.RequestKeyValue]);
            Assert.Same(clone, queue[clone.RequestKeyValue]);
        }
    }
}
