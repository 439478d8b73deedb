using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace LandaRia
{
    public partial class MELRADEXBase
    {
        #region More enums

        /// <summary>Where MELRADEX_RoutinePush traces a routine.</summary>
        public enum TraceOptions
        {
            None = 0,
            ToLog = 1
        }

        /// <summary>Module ids a program passes to MELRADEX_RoutinePush (traced like TraceOptions.ToLog).</summary>
        public enum MELRADEX_MODULE
        {
            MAIN = 1
        }

        /// <summary>Options a program sets from its command line.</summary>
        [Flags]
        public enum SPIAppOption
        {
            None = 0,
            SPIAppOptTaskSpecificAsc = 1
        }

        /// <summary>Flags of a licence activation (bits).</summary>
        [Flags]
        public enum ActivationFlags : uint
        {
            None = 0,
            TrialLicense = 1,
            NeedsActivation = 2,
            ServerGroupMember = 4
        }

        /// <summary>Severity names of the event lists; same scale as EventSeverity.</summary>
        public enum EventSeverities
        {
            None = 0,
            Information = 20,
            Warning = 30,
            Alert = 50,
            Error = 50,
            Fatal = 70
        }

        /// <summary>The kinds of file event a job log holds.</summary>
        public enum FileEventType : short
        {
            None = 0,
            LeftOnlyAdd, RightOnlyAdd, LeftOnlyAlter, RightOnlyAlter, LeftOnlyDelete, RightOnlyDelete, RightOnlyReplace,
            FileAddSucceed, FileAddDryRun, FileAlterSucceed, FileAlterDryRun, FileDeleteSucceed, FileDeleteDryRun, FileReplace
        }

        /// <summary>The codes of the events a sync applies to files and folders.</summary>
        public enum EventCode : short
        {
            None = 0,
            FileApply, DirApply, FileAttrApply, DirAttrApply, FileDelete, DirDelete, FileReplace
        }

        /// <summary>The file types a log can be exported to.</summary>
        public enum FileExtensionType
        {
            Csv = 0,
            Txt,
            Xml
        }

        /// <summary>Numbers of the scheduler manager's messages (SPI_Msg(n)).</summary>
        public enum MELRADEXMessageCode
        {
            MSG_ScheduleLogonTitle = 7100, MSG_SchedMgrInstall, MSG_SchedMgrUserCancelled, MSG_SchedMgrUninstall,
            MSG_SchedMgrInitialized, MSG_SchedMgrNotPausible, MSG_SchedMgrCouldNotStopScheduler, MSG_SchedMgrSelectServer,
            MSG_SchedMgrSelectServerToStop, MSG_SchedMgrSelectServerToStart, MSG_SchedMgrSelectServerToRemove,
            MSG_SchedMgrProgressCheck, MSG_SchedMgrCheckStatus, MSG_SchedMgrScheduleFound, MSG_SchedMgrCheckAfterUninstall,
            MSG_SchedMgrServiceNoLongerInstalled, MSG_SchedMgrInstalled, MSG_SchedMgrInstFailed, MSG_SchedMgrInstFailed1,
            MSG_SchedMgrInstFailed2, MSG_SchedMgrInstFailed3, MSG_SchedMgrInstFailedLogon
        }

        #endregion

        #region Options

        public TraceOptions TraceOption { get; set; } = TraceOptions.ToLog;
        public SPIAppOption SPIAppOptions { get; set; }
        public int SPIAppOptionInt1;
        public int SPIAppOptionInt2;

        #endregion

        #region Routine stack (older form of enter/exit)

        /// <summary>Enters a routine (as MELRADEXEnter); Option TraceOptions.None, or 0, leaves it out of the trace.</summary>
        public int MELRADEX_RoutinePush(string RoutineName, int Option = (int)TraceOptions.ToLog)
        {
            return MELRADEXEnter(RoutineName, Option == 0 ? EnterExitTraceLevels.None : EnterExitTraceLevels.Normal);
        }

        public void MELRADEX_RoutinePop(int Entry)
        {
            MELRADEXExit(Entry);
        }

        #endregion

        #region More error state

        public EventSeverity SPIErr_EventSeverity
        {
            get
            {
                MELRADEXException Ex = MELRADEXErr_LastException;
                return Ex == null ? EventSeverity.Undefined : Ex.EventSeverity;
            }
        }

        public EventCategory SPIErr_EventCategory
        {
            get
            {
                MELRADEXException Ex = MELRADEXErr_LastException;
                return Ex == null ? EventCategory.Undefined : Ex.EventCategory;
            }
        }

        /// <summary>The routine (innermost entered) in which the last error was attached.</summary>
        public string SPIErr_Source
        {
            get { return m_LastErrorSource ?? ""; }
        }

        /// <summary>A variant of MELRADEX_ErrAttach for callers that name the exception ex.</summary>
        public MELRADEXException MELRADEX_ErrAttach(Exception ex, string Desc = "", EventSeverity severity = EventSeverity.Undefined)
        {
            return MELRADEX_ErrAttach(0, Desc, false, -1, false, severity, EventCategory.Undefined, ex, "");
        }

        public MELRADEXException MELRADEX_ErrAttach(int Number, string Desc, Exception ex, EventSeverity severity = EventSeverity.Undefined)
        {
            return MELRADEX_ErrAttach(Number, Desc, false, -1, false, severity, EventCategory.Undefined, ex, "");
        }

        public MELRADEXException MELRADEX_ErrAttach(xMELRADEX_ErrorDescs ErrDesc, string Desc = "", bool NoConsoleThreadExit = false, int LogErrLevel = -1, bool ThrowException = false, EventSeverity Severity = EventSeverity.Undefined, EventCategory Category = EventCategory.Undefined, Exception Exception = null, string Suffix = "")
        {
            return MELRADEX_ErrAttach((int)ErrDesc, Desc, NoConsoleThreadExit, LogErrLevel, ThrowException, Severity, Category, Exception, Suffix);
        }

        #endregion

        #region System

        private static bool WindowsAtLeast(int Major, int Minor)
        {
            OperatingSystem OS = Environment.OSVersion;
            return OS.Platform == PlatformID.Win32NT && OS.Version >= new Version(Major, Minor);
        }

        public bool SPI_IsVista { get { return WindowsAtLeast(6, 0); } }
        public bool MELRADEX_IsWin7 { get { return WindowsAtLeast(6, 1); } }
        public bool IsWin8() { return WindowsAtLeast(6, 2); }

        /// <summary>True when this machine runs a server edition of Windows.</summary>
        public static bool IsServer
        {
            get
            {
                if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                    return false;
                try
                {
                    object ProductType = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\ProductOptions", "ProductType", "WinNT");
                    return !string.Equals(Convert.ToString(ProductType), "WinNT", StringComparison.OrdinalIgnoreCase);
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        public string MELRADEX_GetComputerName()
        {
            return Environment.MachineName;
        }

        /// <summary>Writes the name, version and location of each loaded assembly to the log.</summary>
        public void TraceDLLVersion()
        {
            if (!cMELRADEXLog.LogIsActive)
                return;
            StringBuilder Text = new StringBuilder("Loaded assemblies:");
            foreach (Assembly Loaded in AppDomain.CurrentDomain.GetAssemblies())
            {
                string Location = "";
                string FileVersion = "";
                try
                {
                    Location = Loaded.IsDynamic ? "(dynamic)" : Loaded.Location;
                    if (!string.IsNullOrEmpty(Location) && !Loaded.IsDynamic)
                        FileVersion = FileVersionInfo.GetVersionInfo(Location).FileVersion;
                }
                catch (Exception)
                {
                    // Location or version unknown: list the name alone.
                }
                Text.Append(Environment.NewLine).AppendFormat("{0}, Version={1}, FileVersion={2}, {3}", Loaded.GetName().Name, Loaded.GetName().Version, FileVersion, Location);
            }
            cMELRADEXLog.InsertMsg(Text.ToString(), true, true);
        }

        /// <summary>Writes the lines held for every task, and the memory ring, to the log file.</summary>
        public void DumpWrapTracesForAllTasks()
        {
            cMELRADEXLog.FlushBufferedLinesAllThreads();
            cMELRADEXLog.DumpWrapTrace(false);
        }

        /// <summary>Shows a message to the user; a program without a user interface logs it instead.</summary>
        public void MELRADEXMsgBox(string Message)
        {
            if (cMELRADEXLog.LogIsActive)
                cMELRADEXLog.InsertMsg("MsgBox: " + Message, true, true);
            if (!NoUserInterface)
                Microsoft.VisualBasic.Interaction.MsgBox(Message, Microsoft.VisualBasic.MsgBoxStyle.OkOnly, ProductName);
        }

        #endregion

        #region Numbers, versions and random

        private static readonly Random s_Random = new Random();

        /// <summary>A random whole number from Min to Max, both included.</summary>
        public int GetRandomNumber(int Min, int Max)
        {
            if (Max < Min)
                return Min;
            lock (s_Random)
                return s_Random.Next(Min, Max == int.MaxValue ? Max : Max + 1);
        }

        /// <summary>Sleeps a random number of milliseconds from Min to Max.</summary>
        public void MELRADEX_SleepRandom(int Min, int Max)
        {
            Thread.Sleep(GetRandomNumber(Min, Max));
        }

        /// <summary>The four parts of a version text "a.b.c.d" as bytes; missing or bad parts are 0.</summary>
        public byte[] ParseVersionString(string Version)
        {
            byte[] Parts = new byte[4];
            string[] Texts = (Version ?? "").Trim().Split('.');
            for (int i = 0; i < 4 && i < Texts.Length; i++)
            {
                byte Part;
                byte.TryParse(Texts[i].Trim(), out Part);
                Parts[i] = Part;
            }
            return Parts;
        }

        /// <summary>Packs up to four bytes into one number, the first byte highest, so that versions compare as numbers.</summary>
        public int BytesToInt(byte[] Bytes)
        {
            int Value = 0;
            for (int i = 0; i < 4; i++)
                Value = (Value << 8) | (Bytes != null && i < Bytes.Length ? Bytes[i] : 0);
            return Value;
        }

        public static long MELRADEX_IntegersToLong(int High, int Low)
        {
            return ((long)High << 32) | (uint)Low;
        }

        public static void MELRADEX_LongToIntegers(ref int High, ref int Low, long Value)
        {
            High = (int)(Value >> 32);
            Low = unchecked((int)(Value & 0xFFFFFFFFL));
        }

        #endregion

        #region Formats

        public string MELRADEX_ByteCountToString(long Bytes)
        {
            return FormatByteCount(Bytes);
        }

        /// <summary>A byte count in its largest unit; ShowBytes adds the exact count, ShowBits gives bits, PerSecond adds "/s".</summary>
        public string MELRADEX_FormatByteCount(long Bytes, bool ShowBytes = false, bool ShowBits = false, bool PerSecond = false)
        {
            string Text = ShowBits ? FormatByteCount(Bytes * 8).Replace("bytes", "bits").Replace("B", "b") : FormatByteCount(Bytes);
            if (PerSecond)
                Text += "/s";
            if (ShowBytes && Math.Abs(Bytes) >= 1024)
                Text += string.Format(" ({0:n0} bytes)", Bytes);
            return Text;
        }

        /// <summary>
        /// A duration in seconds as text: h:mm:ss (with days when longer), with milliseconds when
        /// ShowMilliseconds; ShowUnits writes "2h 3m 4s"; Round rounds to whole seconds.
        /// </summary>
        public string SPI_FormatDuration(double Seconds, bool ShowMilliseconds = false, bool ShowUnits = false, bool Round = false)
        {
            if (Round)
                Seconds = Math.Round(Seconds);
            TimeSpan Span = TimeSpan.FromSeconds(Seconds);
            string Text;
            if (ShowUnits)
            {
                StringBuilder Units = new StringBuilder();
                if (Span.Days > 0) Units.AppendFormat("{0}d ", Span.Days);
                if (Span.Days > 0 || Span.Hours > 0) Units.AppendFormat("{0}h ", Span.Hours);
                if (Span.TotalMinutes >= 1) Units.AppendFormat("{0}m ", Span.Minutes);
                Units.Append(ShowMilliseconds ? string.Format("{0}.{1:000}s", Span.Seconds, Span.Milliseconds) : Span.Seconds.ToString() + "s");
                Text = Units.ToString();
            }
            else
            {
                Text = string.Format("{0}:{1:00}:{2:00}", (int)Span.TotalHours, Span.Minutes, Span.Seconds);
                if (ShowMilliseconds)
                    Text += string.Format(".{0:000}", Span.Milliseconds);
            }
            return Text;
        }

        /// <summary>Durations are kept in the database as a time of day after the zero date: this gives the seconds.</summary>
        public double MELRADEX_DBDuration(DateTime DBTime)
        {
            if (DBTime < DBDateZero)
                return DBTime.TimeOfDay.TotalSeconds;
            return (DBTime - DBDateZero).TotalSeconds;
        }

        /// <summary>A value from a database or data row as text: "" for null and DBNull.</summary>
        public string MELRADEX_StringFromObj(object Value)
        {
            if (Value == null || Value is DBNull)
                return "";
            return Convert.ToString(Value);
        }

        public static string TimeSpanDisplayShort(TimeSpan Span)
        {
            if (Span.TotalDays >= 1)
                return string.Format("{0}d {1}:{2:00}:{3:00}", Span.Days, Span.Hours, Span.Minutes, Span.Seconds);
            return string.Format("{0}:{1:00}:{2:00}", Span.Hours, Span.Minutes, Span.Seconds);
        }

        /// <summary>The time span rounded to a multiple of SecsToRound seconds.</summary>
        public static TimeSpan RoundSeconds(TimeSpan elapsed, int SecsToRound)
        {
            if (SecsToRound <= 0)
                return elapsed;
            long Unit = TimeSpan.TicksPerSecond * SecsToRound;
            return TimeSpan.FromTicks((long)Math.Round((double)elapsed.Ticks / Unit) * Unit);
        }

        /// <summary>A value for a trace line: "Nothing" for null, "DBNull" for a database null, dates in ISO form.</summary>
        public static string DisplayObject(object Value)
        {
            if (Value == null)
                return "Nothing";
            if (Value is DBNull)
                return "DBNull";
            if (Value is DateTime)
                return ((DateTime)Value).ToString("yyyy-MM-dd HH:mm:ss.fff");
            if (Value is byte[])
                return DisplayHexFromBytes((byte[])Value);
            return Value.ToString();
        }

        public static string DisplayHexFromBytes(byte[] Bytes)
        {
            if (Bytes == null)
                return "";
            StringBuilder Hex = new StringBuilder(Bytes.Length * 2);
            foreach (byte B in Bytes)
                Hex.Append(B.ToString("X2"));
            return Hex.ToString();
        }

        /// <summary>The entries of a dictionary as "key=value" text; OneLine puts them on one line, else one a line.</summary>
        public static string DisplayDictionary<TKey, TValue>(IDictionary<TKey, TValue> Dictionary, bool OneLine)
        {
            if (Dictionary == null)
                return "Nothing";
            StringBuilder Text = new StringBuilder();
            foreach (KeyValuePair<TKey, TValue> Entry in Dictionary)
            {
                if (Text.Length > 0)
                    Text.Append(OneLine ? ", " : Environment.NewLine);
                Text.Append(DisplayObject(Entry.Key)).Append('=').Append(DisplayObject(Entry.Value));
            }
            return Text.ToString();
        }

        /// <summary>The items of a list as text; OneLine puts them on one line, else one a line.</summary>
        public static string DisplayArray<T>(IEnumerable<T> Values, bool OneLine)
        {
            if (Values == null)
                return "Nothing";
            StringBuilder Text = new StringBuilder();
            foreach (T Value in Values)
            {
                if (Text.Length > 0)
                    Text.Append(OneLine ? ", " : Environment.NewLine);
                Text.Append(DisplayObject(Value));
            }
            return Text.ToString();
        }

        /// <summary>A hex dump of Length bytes of unmanaged memory, 16 a line.</summary>
        public string MELRADEX_DumpMemory(IntPtr Address, int Length)
        {
            if (Address == IntPtr.Zero || Length <= 0)
                return "";
            byte[] Bytes = new byte[Length];
            Marshal.Copy(Address, Bytes, 0, Length);
            StringBuilder Dump = new StringBuilder();
            for (int Offset = 0; Offset < Length; Offset += 16)
            {
                if (Offset > 0)
                    Dump.Append(Environment.NewLine);
                Dump.AppendFormat("{0:X4} ", Offset);
                for (int i = Offset; i < Offset + 16 && i < Length; i++)
                    Dump.AppendFormat(" {0:X2}", Bytes[i]);
            }
            return Dump.ToString();
        }

        #endregion

        #region Masks

        /// <summary>
        /// Visual Basic's Like for file masks: * any text, ? one character, # one digit, [..] a set.
        /// Case counts, as in Like with Option Compare Binary.
        /// </summary>
        public static bool SPILike(string Text, string Mask)
        {
            return Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(Text ?? "", Mask ?? "", Microsoft.VisualBasic.CompareMethod.Binary);
        }

        /// <summary>
        /// Puts the characters that Like reads as a pattern but a file or folder name may hold ([ and #) in
        /// brackets so that they match themselves. * and ? stay wildcards: no name holds them, and the
        /// masks of a rule (RuleMasks) are matched with them.
        /// </summary>
        public string SPI_RemoveLikeCharacters(string Text)
        {
            StringBuilder Result = new StringBuilder();
            foreach (char C in Text ?? "")
            {
                if (C == '[' || C == '#')
                    Result.Append('[').Append(C).Append(']');
                else
                    Result.Append(C);
            }
            return Result.ToString();
        }

        #endregion
    }

    /// <summary>Error numbers with a fixed meaning.</summary>
    public enum xMELRADEX_ErrorDescs
    {
        MELRADEX_Internal_Error = 1000
    }
}
