using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using LandaRia;
using Xunit;

namespace SPITrimTracing.Tests
{
    /// <summary>Runs SPITrimTracing.exe on a folder of made-up trace files.</summary>
    public class TrimTracingTests : IDisposable
    {
        private readonly string m_Folder = Path.Combine(Path.GetTempPath(), "TrimTests-" + Guid.NewGuid().ToString("N"));

        public TrimTracingTests()
        {
            Directory.CreateDirectory(m_Folder);
        }

        public void Dispose()
        {
            Directory.Delete(m_Folder, true);
        }

        private void Trace(string Name, int AgeHours)
        {
            string FullPath = Path.Combine(m_Folder, Name);
            Directory.CreateDirectory(Path.GetDirectoryName(FullPath));
            File.WriteAllText(FullPath, "trace");
            File.SetLastWriteTimeUtc(FullPath, DateTime.UtcNow.AddHours(-AgeHours));
        }

        private string[] Remaining()
        {
            return Directory.GetFiles(m_Folder, "*", SearchOption.AllDirectories)
                .Select(F => F.Substring(m_Folder.Length + 1).Replace('\\', '/')).OrderBy(F => F, StringComparer.Ordinal).ToArray();
        }

        private static int Run(string Switches)
        {
            string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SPITrimTracing.exe");
            bool OnMono = Type.GetType("Mono.Runtime") != null;
            ProcessStartInfo Start = new ProcessStartInfo(OnMono ? "mono" : Exe, (OnMono ? "\"" + Exe + "\" " : "") + Switches)
            {
                UseShellExecute = false,
                CreateNoWindow = true
            };
            // The program joins paths with backslashes; Mono maps them on Unix.
            if (OnMono)
                Start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process Trim = Process.Start(Start))
            {
                Assert.True(Trim.WaitForExit(60000), "SPITrimTracing did not end");
                return Trim.ExitCode;
            }
        }

        [Fact]
        public void DeletesOldTracesOfEachGroupAndWritesItsLog()
        {
            Trace("AppA 201201 old1.MELRADEX_Log", 100);
            Trace("AppA 201202 old2.MELRADEX_Log", 90);
            Trace("AppA 201203 new.MELRADEX_Log", 1);
            Trace("AppB 201201 old1.MELRADEX_Log", 100);
            Trace("AppB 201202 old2.MELRADEX_Log", 90);
            Trace("NoSpaceOld.MELRADEX_Log", 100);
            Trace("other old.txt", 100);
            Trace("sub/Deep 1 old.MELRADEX_Log", 100);
            Trace("sub/Deep 2 old.MELRADEX_Log", 90);
            DateTime Started = DateTime.UtcNow.AddSeconds(-2);

            Assert.Equal(0, Run("/P\"" + m_Folder + "\" /D24 /T"));

            // Per group (the name up to the first space, files in path order): the first old file is
            // held back; a newer file of the group keeps it, the end of the group deletes it, and the
            // last group keeps it. Later old files are deleted. Names without a space and other
            // extensions stay.
            Assert.Equal(new[]
            {
                "AppA 201201 old1.MELRADEX_Log",
                "AppA 201203 new.MELRADEX_Log",
                "NoSpaceOld.MELRADEX_Log",
                "other old.txt",
                "sub/Deep 1 old.MELRADEX_Log",
            }, Remaining());

            // Its own trace goes to the product's shared trace folder.
            MELRADEXBase Product = new MELRADEXBase("SPI", MELRADEXBase.ProductIds.NotSet, "", "");
            string Traces = Path.Combine(Product.SharedDataFolder, "SPI", "Traces");
            string Log = Directory.GetFiles(Traces, "TraceTrimming *.MELRADEX_Log").Where(F => File.GetLastWriteTimeUtc(F) >= Started).OrderBy(F => F).Last();
            string Text = File.ReadAllText(Log);
            Assert.Contains("4 files deleted", Text);
            Assert.Contains("deleted " + Path.Combine(m_Folder, "AppB 201201 old1.MELRADEX_Log"), Text);
        }

        [Fact]
        public void HubScanVolGroupDeletesEveryOldFile()
        {
            Trace("HubScanVol 1.MELRADEX_Log", 100);
            Trace("HubScanVol 2.MELRADEX_Log", 90);
            Trace("HubScanVol 3.MELRADEX_Log", 1);

            Assert.Equal(0, Run("/P" + m_Folder + " /D24"));

            Assert.Equal(new[] { "HubScanVol 3.MELRADEX_Log" }, Remaining());
        }

        [Fact]
        public void DefaultCutoffKeepsTwoDays()
        {
            Trace("App 1.MELRADEX_Log", 100);
            Trace("App 2.MELRADEX_Log", 80);
            Trace("App 3.MELRADEX_Log", 30);
            Trace("Other 1.MELRADEX_Log", 1);

            Assert.Equal(0, Run("/P" + m_Folder));

            // 30 hours is within the default 48: it stays and keeps the held first file of its group.
            Assert.Equal(new[] { "App 1.MELRADEX_Log", "App 3.MELRADEX_Log", "Other 1.MELRADEX_Log" }, Remaining());
        }

        [Theory]
        [InlineData("/X")]
        [InlineData("/Dabc")]
        [InlineData("/TX")]
        [InlineData("/P{0}")]
        public void BadCommandLineDeletesNothing(string BadSwitch)
        {
            Trace("App 1.MELRADEX_Log", 100);
            Trace("App 2.MELRADEX_Log", 90);

            // A second /P counts as an error too, even for the same folder.
            Assert.Equal(0, Run("/P" + m_Folder + " /D24 " + string.Format(BadSwitch, m_Folder)));

            Assert.Equal(new[] { "App 1.MELRADEX_Log", "App 2.MELRADEX_Log" }, Remaining());
        }
    }
}
