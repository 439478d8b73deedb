using System;
using System.IO;
using System.Linq;
using LandaRia;
using Xunit;

namespace LandaRia.Tests
{
    public class MELRADEXBaseTests : IDisposable
    {
        private readonly MELRADEXBase m_Base = new MELRADEXBase("TestProduct", MELRADEXBase.ProductIds.None, "9.1.0", "9.1.0.0", false, MELRADEXBase.MELRADEXProgramIds.Unknown);
        private readonly string m_Folder = Path.Combine(Path.GetTempPath(), "LandaRiaTests-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            m_Base.cMELRADEXLog.LogStop();
            if (Directory.Exists(m_Folder))
                Directory.Delete(m_Folder, true);
        }

        private string[] LogFiles()
        {
            return Directory.Exists(m_Folder) ? Directory.GetFiles(m_Folder, "*.MELRADEX_Log") : new string[0];
        }

        [Fact]
        public void EnterAndExitNestPerThreadAndIndentTheTrace()
        {
            m_Base.cMELRADEXLog.LogFolder = m_Folder;
            m_Base.cMELRADEXLog.LogStart(true, true, 0);

            int Outer = m_Base.MELRADEXEnter("Outer");
            int Inner = m_Base.MELRADEXEnter("Inner", MELRADEXBase.EnterExitTraceLevels.Methods);
            Assert.Equal(1, Outer);
            Assert.Equal(2, Inner);
            Assert.Equal(2, m_Base.MELRADEX_StackEntries);
            m_Base.cMELRADEXLog.InsertMsg("in the inner routine");
            m_Base.MELRADEXExit(Inner);
            Assert.Equal(1, m_Base.MELRADEX_StackEntries);
            m_Base.MELRADEXExit(Outer);
            Assert.Equal(0, m_Base.MELRADEX_StackEntries);
            m_Base.cMELRADEXLog.LogStop();

            string[] Lines = File.ReadAllLines(LogFiles().Single());
            string Msg = Lines.Single(L => L.Contains("in the inner routine"));
            string Enter = Lines.Single(L => L.Contains("Enter Outer"));
            // Two routines entered: indent 2 + 2 * 4; the Enter line of the first stands at the base indent.
            Assert.Contains(new string(' ', 10) + "in the inner routine", Msg);
            Assert.DoesNotContain(new string(' ', 4) + "Enter Outer", Enter);
            Assert.Contains(Lines, L => L.Contains("Exit Inner"));
        }

        [Fact]
        public void ExitOfAnOuterRoutineLeavesTheRoutinesEnteredAfterIt()
        {
            int Outer = m_Base.MELRADEXEnter("Outer");
            m_Base.MELRADEXEnter("Missed1");
            m_Base.MELRADEXEnter("Missed2");

            m_Base.MELRADEXExit(Outer);
            Assert.Equal(0, m_Base.MELRADEX_StackEntries);

            // An id that is no longer on the stack (or 0, when Enter never ran) changes nothing.
            int Again = m_Base.MELRADEXEnter("Again");
            m_Base.MELRADEXExit(3);
            m_Base.MELRADEXExit(0);
            Assert.Equal(1, m_Base.MELRADEX_StackEntries);
            m_Base.MELRADEXExit(Again);
        }

        [Fact]
        public void TraceFileNameFollowsPrefixMachineAndTime()
        {
            MELRADEXLog Log = m_Base.cMELRADEXLog;
            Log.LogFolder = m_Folder;
            Log.LogFileNamePrefix = "Trim:Test";
            Log.StartFileNameWithDate = false;
            Log.LogStart(true, true, 0);
            Log.LogStop();
            Log.StartFileNameWithDate = true;
            Log.LogStart(true, true, 0);
            Log.LogStop();

            string[] Names = LogFiles().Select(Path.GetFileName).OrderBy(N => N).ToArray();
            Assert.Equal(2, Names.Length);
            string Machine = Environment.MachineName.ToUpperInvariant();
            // The ':' a file name can't hold becomes '_'; the prefix and machine lead, or the date leads.
            Assert.Single(Names, N => System.Text.RegularExpressions.Regex.IsMatch(N, "^\\d{6} \\d{6} Trim_Test " + Machine + "\\.MELRADEX_Log$"));
            Assert.Single(Names, N => System.Text.RegularExpressions.Regex.IsMatch(N, "^Trim_Test " + Machine + " \\d{6} \\d{6}(-\\d+)?\\.MELRADEX_Log$"));
        }

        [Fact]
        public void LogFolderTakesOnlyARootedPath()
        {
            MELRADEXLog Log = m_Base.cMELRADEXLog;
            Log.LogFolder = m_Folder;
            string Accepted = Log.LogFolder;
            Log.LogFolder = "relative" + Path.DirectorySeparatorChar + "folder";
            Assert.Equal(Accepted, Log.LogFolder);
            // The folder ends with the separator of its own kind (a Unix path takes '/').
            Assert.Equal(m_Folder + Path.DirectorySeparatorChar, Accepted);
        }

        [Fact]
        public void WrapTraceKeepsTheNewestLinesInMemoryUntilDumped()
        {
            MELRADEXLog Log = m_Base.cMELRADEXLog;
            Log.LogFolder = m_Folder;
            Log.LogStart(true, true, 4);
            for (int i = 1; i <= 6; i++)
                Log.InsertMsg("line " + i.ToString());
            Assert.True(Log.LogIsActive);
            Assert.False(Log.LogIsOpen());
            Assert.Empty(LogFiles());

            Log.DumpWrapTrace(true);
            Log.LogStop();
            string Text = File.ReadAllText(LogFiles().Single());
            // A ring of 4 slots holds the 3 newest lines.
            Assert.Contains("line 6", Text);
            Assert.Contains("line 4", Text);
            Assert.DoesNotContain("line 3", Text);
        }

        [Fact]
        public void LogStopWritesTheLinesThatOtherThreadsHeldBack()
        {
            MELRADEXLog Log = m_Base.cMELRADEXLog;
            Log.LogFolder = m_Folder;
            Log.LogStart(true, true, 0);
            var Worker = new System.Threading.Thread(() =>
            {
                Log.BufferedLinesMax = 50;
                Log.InsertMsg("held line 1");
                Log.InsertMsg("held line 2");
            });
            Worker.Start();
            Worker.Join();

            Log.LogStop();
            string Text = File.ReadAllText(LogFiles().Single());
            Assert.Contains("held line 1", Text);
            Assert.Contains("held line 2", Text);
        }

        [Fact]
        public void ErrAttachKeepsTheErrorOfTheThreadUntilCleared()
        {
            MELRADEXException Attached = m_Base.MELRADEX_ErrAttach(0, "Copy failed", Exception: new FileNotFoundException("gone.txt missing"));
            Assert.Same(Attached, m_Base.MELRADEX_ThreadException);
            Assert.Equal((int)MELRADEXException.ExceptionCodes.File_Not_Found, m_Base.SPIErr_Number);
            Assert.Equal(MELRADEXBase.EventSeverity.Event_Warning, Attached.EventSeverity);
            Assert.Contains("Copy failed", m_Base.MELRADEXErr_Description);
            Assert.Contains("gone.txt missing", m_Base.MELRADEXErr_Description);

            Assert.Throws<MELRADEXException>(() => m_Base.MELRADEX_ErrRaise());
            m_Base.MELRADEX_ErrClear();
            Assert.Null(m_Base.MELRADEX_ThreadException);
            m_Base.MELRADEX_ErrRaise();

            Assert.Throws<MELRADEXException>(() => m_Base.MELRADEX_ErrAttach(1001, "Job canceled by user.", ThrowException: true));
            Assert.Equal(1001, m_Base.MELRADEXErr_LastException.ErrNumber);
        }

        [Theory]
        [InlineData("/P\"C:\\My Traces\" /T", "/P\"C:\\My Traces\"", "/T")]
        [InlineData("  first   second", "first", "second")]
        [InlineData("\"all quoted\" rest", "all quoted", "rest")]
        [InlineData("last", "last", "")]
        public void ParseDelimitedStringTakesTheFirstItemOutsideQuotes(string Source, string Item, string Rest)
        {
            string Text = Source;
            Assert.Equal(Item, m_Base.MELRADEX_ParseDelimitedString(ref Text, " "));
            Assert.Equal(Rest, Text);
        }
    }
}
