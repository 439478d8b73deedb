/*
 * Keeps a text trace for the process. It writes either straight to a file through a LogWriter, or
 * into an in-memory ring of lines that DumpWrapTrace later copies into a file. InsertMsg builds
 * each line with a time, the time since the same task's previous line, and an indent, then passes
 * it to WriteLineToOutput. That method may hold the line in the task's buffer queue, adds a header
 * line when the day, session, task, thread or log task id changes, and appends the line to the
 * file or the ring. Per-task state sits in m_TaskOptionList, keyed by the base object's
 * CurrentTaskKey, and the mutex m_LogLock guards it, the writer and the ring. Nothing is kept
 * until LogStart runs; a file that passes its size limit is closed and a new one opened, and
 * LogStop or Dispose flushes the buffers and closes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace LandaRia
{

	/// <summary>
	/// One destination at a time, file or ring. A System.Threading.Mutex can be re-entered by the
	/// thread that owns it, so nested calls made while m_LogLock is held do not block, such as
	/// InsertMsg calling LogStop and LogStart during a split.
	/// </summary>
	public class MELRADEXLog : IDisposable
	{

		/// <summary>
		/// Supplies folder defaults, task keys, thread display text and event logging; every error
		/// path reports through its SPI_LogEvent.
		/// </summary>
		private readonly MELRADEXBase m_cMELRADEX;
		/// <summary>
		/// Static, so it is shared by all instances: the first folder the LogFolder setter accepts
		/// becomes the default for later instances built without a folder.
		/// </summary>
		private static string s_DefaultLogFolder;
		/// <summary>
		/// Holds the folder with the trailing separator that MELRADEX_BackslashAtEnd gives it; a
		/// stored "\" reads back as "".
		/// </summary>
		private string m_LogFolder = "";
		private string m_LogFileNamePrefix;
		private string m_LogFileNameExtension;
		private string m_LogFullPath;
		private LogWriter m_LogWriter;
		private bool m_IncludeTimeStamp;
		private bool m_IncludeDurations;
		/// <summary>
		/// Counts characters, plus 2 per line for the line end, not bytes; it is compared with
		/// m_LogSizeLimit in InsertMsg and reset on every open, close and stop.
		/// </summary>
		private decimal m_LogFileSize;
		private bool m_TraceMemory;
		/// <summary>
		/// True while FlushBufferedLinesSince runs, so that InsertMsg does not start a size split
		/// in the middle of a flush.
		/// </summary>
		private bool m_FlushingBuffers;
		private Mutex m_LogLock = new Mutex(false);

		/// <summary>
		/// 100 * 1024 * 1024 = 104,857,600 characters.
		/// </summary>
		private const decimal m_MaxLogFileSize = 100 * 1024 * 1024;

		/// <summary>
		/// Ring of saved lines. m_WrapTraceNext is the slot for the next line and -1 means no ring;
		/// m_WrapTraceStart is the oldest line. When Next catches up with Start, Start moves on, so
		/// a ring of size 3 keeps at most 2 lines.
		/// </summary>
		private string[] m_WrapTrace;
		private int m_WrapTraceNext = -1;
		private int m_WrapTraceStart;
		/// <summary>
		/// The date of the last header; setting it to DBDateZero makes the next written line get a
		/// header.
		/// </summary>
		private DateTime m_LastDateDisplayed;
		/// <summary>
		/// Counts dumps since the last change of day, and WriteLineToOutput resets it on a new day;
		/// from 100 on, DumpWrapTrace keeps the file open.
		/// </summary>
		private int m_NumWrapTraces;
		private bool m_GenerateInfoLines = true;
		/// <summary>
		/// Set only while InsertMsg splits a large file. It makes LogStop keep the task options and
		/// size limit, and makes LogStop and OpenLogFile leave out their call-stack lines.
		/// </summary>
		private bool m_SplittingTrace;

		private  readonly object m_ThreadLoggingLock = new object();
		/// <summary>
		/// Null means every thread logs; once created it holds only the threads that were switched
		/// off, each with the value false.
		/// </summary>
		private Dictionary<int, bool> m_ThreadLogging = null;

		/// <summary>
		/// Values from the previous InsertMsg, compared with the current ones to decide whether to
		/// print a memory or handle line.
		/// </summary>
		private long InsertMsg_LastMemorySize;
		private long InsertMsg_LastWrkSetSize;
		private int InsertMsg_LastHandleCount;
		private readonly StringBuilder InsertMsg_OutputLine = new StringBuilder(8192);

		/// <summary>
		/// The identity of the last line written; a change in any of these can make
		/// WriteLineToOutput write a header first.
		/// </summary>
		private string WriteLineToOutput_LastSessionId = "";
		private string WriteLineToOutput_LastLogTaskId = "";
		private string WriteLineToOutput_LastTaskKey = "";
		private string WriteLineToOutput_LastThreadIdDisplay = "";

		private readonly StringBuilder WriteLineToOutput_OutputLine = new StringBuilder(2048);
		private Guid _ClassGuid = Guid.NewGuid();
		/// <summary>
		/// Static for all instances; when true, InsertMsg adds a handle and thread count line each
		/// time the handle count has changed since its last line.
		/// </summary>
		public static bool LogHandleCount { get; set; }
		/// <summary>
		/// Goes up by one for each line queued in WriteLineToOutput and down by one for each line
		/// taken off in the flush methods.
		/// </summary>
		internal int BufferedLineCount { get; set; }
		private string _Title;
		public string Title
		{
			get
			{
				return _Title;
			}
			set
			{
				// Null and "" count as equal, so setting the same title again writes nothing.
				if ((value ?? "") != (_Title ?? ""))
				{
					_Title = value;
					if (!String.IsNullOrWhiteSpace(_Title) && m_GenerateInfoLines)
					{
						// InsertMsg returns at once while the log is inactive, so a title set
						// before LogStart only appears in the header that OpenLogFile writes.
						InsertMsg(Environment.NewLine + "Title=" + Title + Environment.NewLine, true, true);
					}
				}
			}
		}
		internal Guid ClassGuid
		{
			get
			{
				return _ClassGuid;
			}
		}
		public int DetailLevel { get; set; }
		public string LogFolder
		{
			get
			{
				if (m_LogFolder == @"\")
				{
					return "";
				}
				else
				{
					return m_LogFolder;
				}
			}
			// Only a drive path such as c:\x or a UNC path is accepted (under Mono on Unix also a
			// rooted path such as /x); any other value is ignored and the current folder stays.
			set
			{
				// Accepts "c:\x" (its second character is ":"), a path starting with two
				// backslashes, or, where the separator is "/", a path starting with "/"; anything
				// shorter than 2 characters is ignored.
				value = (value ?? "").Trim(' ');
				if (value.Length >= 2)
				{
					if (value.Substring(1, 1) == ":" || value.StartsWith(@"\\") || (Path.DirectorySeparatorChar == '/' && value.StartsWith("/")))
					{
						value = m_cMELRADEX.MELRADEX_BackslashAtEnd(value);
						// A path starting with two backslashes is ignored when the user name is
						// SYSTEM, and the old folder stays.
						if (value.StartsWith(@"\\") && Environment.UserName.ToUpperInvariant() == "SYSTEM")
						{
							return;
						}

						if (string.IsNullOrWhiteSpace(s_DefaultLogFolder))
						{
							s_DefaultLogFolder = value;
						}

						// The comparison ignores case. With a file open, the closing message goes
						// to the old file, LogStart(true, true, 0) then opens a file in the new
						// folder with time stamps, durations and info lines on, and the "changed
						// from" message goes into the new file.
						if (value.ToUpperInvariant() != m_LogFolder.ToUpperInvariant())
						{

							if ((this.LogIsOpen()))
							{
								this.InsertMsg("Closing trace to change to new trace folder: " + value, true, true);
								this.LogStop();
								var PrevFolder = m_LogFolder;
								m_LogFolder = value;
								this.LogStart(true, true, 0);
								InsertMsg("Trace folder changed from: " + PrevFolder, true, true);
							}
							else
							{
								m_LogFolder = value;
							}
						}
					}
				}
			}
		}

		public string LogFileNamePrefix
		{
			get
			{
				return m_LogFileNamePrefix;
			}
			set
			{
				// Both name parts pass through ForceValidFileName before OpenLogFile joins them.
				m_LogFileNamePrefix = m_cMELRADEX.ForceValidFileName(value);
			}
		}

		public string LogFileNameExtension
		{
			get
			{
				return m_LogFileNameExtension;
			}

			set
			{
				m_LogFileNameExtension = m_cMELRADEX.ForceValidFileName(value);
				// "log" becomes ".log", so OpenLogFile can append the extension directly.
				if (!m_LogFileNameExtension.StartsWith("."))
				{
					m_LogFileNameExtension = "." + m_LogFileNameExtension;
				}
			}
		}
		public bool StartFileNameWithDate { get; set; } = true;

		public bool LogIsActive
		{
			get
			{
				// Active with a file open or with a ring started; InsertMsg returns at once when
				// this is false.
				return ((m_LogWriter != null) || (m_WrapTraceNext >= 0));
			}
		}

		public MELRADEXLog(MELRADEXBase cMELRADEX, string Folder = "", string FileNamePrefix = "AppLog", string FileNameExtension = ".MELRADEX_Log")
		{

			m_cMELRADEX = cMELRADEX;
			if (string.IsNullOrWhiteSpace(Folder))
			{
				// s_DefaultLogFolder may still be null; the setter turns null into "" and ignores
				// it, so m_LogFolder stays "" and OpenLogFile later picks a folder.
				this.LogFolder = s_DefaultLogFolder;
			}
			else
			{
				this.LogFolder = Folder;
			}

			this.LogFileNamePrefix = FileNamePrefix;
			this.LogFileNameExtension = FileNameExtension;
		}
		/// <summary>
		/// Unlike the constructor above, this one does not fall back to s_DefaultLogFolder for an
		/// empty folder.
		/// </summary>
		public MELRADEXLog(MELRADEXBase cMELRADEX, string Folder, string FileNamePrefix, string FileNameExtension, bool StartFileNameWithDate)
		{
			m_cMELRADEX = cMELRADEX;
			this.LogFolder = Folder;
			this.LogFileNamePrefix = FileNamePrefix;
			this.LogFileNameExtension = FileNameExtension;
			this.StartFileNameWithDate = StartFileNameWithDate;
		}

		/// <summary>
		/// The size at which a log file is split: the default m_MaxLogFileSize, or 1 GB for a
		/// large trace.
		/// </summary>
		public enum enumLimitLogSize
		{
			Default = 0,
			LimitLogTo1Gb = 1
		}

		/// <summary>
		/// Put back to m_MaxLogFileSize by every LogStop except one made during a size split.
		/// </summary>
		private decimal m_LogSizeLimit = m_MaxLogFileSize;

		/// <summary>
		/// Detail bits of DetailLevel that the log's callers test by these names.
		/// </summary>
		[Flags]
		public enum lvlEnum
		{
			/// <summary>The SQL commands a database context sends (the T_0100 bit of the detail level).</summary>
			lvl_SqlCommands = 0x00000100
		}

		/// <summary>
		/// Starts the log with its file split at the given size; the limit holds until LogStop.
		/// </summary>
		public bool LogStart([Optional, DefaultParameterValue(true)] bool IncludeTimeStamp, [Optional, DefaultParameterValue(true)] bool IncludeDurations, enumLimitLogSize LimitLogSize)
		{
			// 1024 * 1024 * 1024 = 1,073,741,824 characters; the limit is set before the lock is
			// taken.
			m_LogSizeLimit = LimitLogSize == enumLimitLogSize.LimitLogTo1Gb ? 1024m * 1024 * 1024 : m_MaxLogFileSize;
			return LogStart(IncludeTimeStamp, IncludeDurations, true, 0);
		}

		/// <summary>
		/// Writes a text handed over by other code (e.g. a database context's log) as a log line.
		/// </summary>
		public void mthActivityLogText(string Text)
		{
			// Trailing CR and LF are removed because the writer ends each line itself.
			if (LogIsActive && !string.IsNullOrEmpty(Text))
				InsertMsg(Text.TrimEnd('\r', '\n'), true, true);
		}

		public bool LogStart(bool GenerateInfoLines, int WrapTraceSize)
		{
			// Neither time stamps nor durations are written in this form.
			return LogStart(false, false, GenerateInfoLines, WrapTraceSize);
		}

		public bool LogStart(bool IncludeTimeStamp = true, bool IncludeDurations = true, int WrapTraceSize = 0)
		{
			return LogStart(IncludeTimeStamp, IncludeDurations, true, WrapTraceSize);
		}

		/// <summary>
		/// When a file is already open it returns true and changes no flags. With WrapTraceSize
		/// &gt; 0 it only creates a ring, and only if none exists, so a second call keeps the first
		/// ring and size. With 0 and a ring running, it dumps the ring into a new file that stays
		/// open; otherwise it opens a file.
		/// </summary>
		public bool LogStart(bool IncludeTimeStamp, bool IncludeDurations, bool GenerateInfoLines, int WrapTraceSize)
		{
			try
			{
				this.m_LogLock.WaitOne();
				if ((m_LogWriter != null))
				{
					return true;
				}
				m_IncludeTimeStamp = IncludeTimeStamp;
				m_IncludeDurations = IncludeDurations;
				this.m_GenerateInfoLines = GenerateInfoLines;

				if (WrapTraceSize > 0)
				{
					if (m_WrapTraceNext == -1)
					{
						m_WrapTrace = new string[WrapTraceSize];
						m_WrapTraceStart = 0;
						m_WrapTraceNext = 0;
					}

				}
				else if (LogIsActive)
				{
					this.DumpWrapTrace(true);
				}
				else
				{
					OpenLogFile();
				}
				return true;
			}
			catch (Exception e)
			{
				// A failure is logged as an event and the whole log is stopped, so the caller gets
				// false and an inactive log.
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.LogStart error: " + Environment.NewLine + e.ToString(), false);
				LogStop();
				return false;
			}
			finally
			{
				this.m_LogLock.ReleaseMutex();
			}
		}

		/// <summary>
		/// Every caller shown holds m_LogLock already. It picks a folder, builds a file name that
		/// does not exist yet, opens the writer and writes the info header.
		/// </summary>
		private void OpenLogFile()
		{
			try
			{
				if ((m_LogWriter != null))
				{
					return;
				}

				string LogNameWithMachine;
				string OpenLogFile_TimeStamp;

				string LogFileName;

				// With no folder: a process without a user interface uses the shared data folder;
				// otherwise the folder is built under Documents (or c:\Traces) with the major
				// version appended, so "7.2" gives 7, and a version that does not parse gives 0
				// and no number.
				if (string.IsNullOrWhiteSpace(this.LogFolder))
				{
					if (m_cMELRADEX.NoUserInterface)
					{
						LogFolder = m_cMELRADEX.SharedDataFolderForProductVersion + @"Traces\";
					}
					else
					{
						int MainVersion;
						Int32.TryParse(m_cMELRADEX.ProductVersion.Split('.')[0], out MainVersion);
						var Parent = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
						if (string.IsNullOrWhiteSpace(Parent))
						{
							Parent = @"c:\Traces";
						}

						if (MainVersion == 0)
						{
							LogFolder = Parent + m_cMELRADEX.BaseFolderForProduct + @"\Traces\";
						}
						else
						{
							LogFolder = Parent + m_cMELRADEX.BaseFolderForProduct + MainVersion.ToString() + @"\Traces\";
						}
					}
				}

				// If creating the folder fails, the folder under Documents without the version
				// number is used; a failure there falls through to the outer catch.
				if (!Directory.Exists(LogFolder))
				{
					try
					{
						Directory.CreateDirectory(LogFolder);
					}
					catch (Exception FolderException)
					{
						var Parent = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
						if (string.IsNullOrWhiteSpace(Parent))
						{
							Parent = @"c:\Traces";
						}
						LogFolder = Parent + m_cMELRADEX.BaseFolderForProduct + @"\Traces\";
						if (!Directory.Exists(LogFolder))
						{
							Directory.CreateDirectory(LogFolder);
						}
					}
				}

				// "AppLog" on machine PC1 becomes "AppLog PC1"; a prefix that already ends with
				// the upper-case machine name is not extended again.
				LogNameWithMachine = m_LogFileNamePrefix;
				if (!LogNameWithMachine.EndsWith(Environment.MachineName.ToUpperInvariant()))
				{
					LogNameWithMachine += " " + Environment.MachineName.ToUpperInvariant();
				}

				if (this.StartFileNameWithDate)
				{
					// The name is "yyMMdd HHmmss prefix machine" plus the extension; if that file
					// exists, "-1", "-2" and so on are added before the extension until the name
					// is free.
					OpenLogFile_TimeStamp = string.Format("{0}{1:yyMMdd HHmmss} {2}", LogFolder, DateTime.Now, LogNameWithMachine);
					LogFileName = OpenLogFile_TimeStamp + m_LogFileNameExtension;
					int Suffix = 0;
					while (File.Exists(LogFileName))
					{
						Suffix += 1;
						LogFileName = OpenLogFile_TimeStamp + "-" + Suffix.ToString() + m_LogFileNameExtension;
					}
				}
				else
				{
					// Same as above with the prefix first and the time after it.
					OpenLogFile_TimeStamp = string.Format("{0}{1} {2:yyMMdd HHmmss}", LogFolder, LogNameWithMachine, DateTime.Now);
					LogFileName = OpenLogFile_TimeStamp + m_LogFileNameExtension;
					int Suffix = 0;
					while (File.Exists(LogFileName))
					{
						Suffix += 1;
						LogFileName = OpenLogFile_TimeStamp + "-" + Suffix.ToString() + m_LogFileNameExtension;
					}
				}
				m_LogFullPath = LogFileName;

				m_LogWriter = new LogWriter(LogFileName, this);
				// The header below is written straight to the writer and is not added to
				// m_LogFileSize.
				this.m_LogFileSize = 0;
				if (m_GenerateInfoLines)
				{
					m_LogWriter.WriteLine(Environment.NewLine + string.Format("TraceLog for {0}, {1}, Product={2} {3}", m_cMELRADEX.ProductName, m_cMELRADEX.MELRADEX_ProgramName, m_cMELRADEX.MELRADEX_ProductNameFromId(m_cMELRADEX.MELRADEX_ProductId), m_cMELRADEX.ProductVersion) + ", AssemblyVersion=" + m_cMELRADEX.AssemblyVersion + Environment.NewLine + "Interactive=" + Environment.UserInteractive.ToString() + ", Process ID=" + Process.GetCurrentProcess().Id.ToString() + ", UserId=" + Environment.UserDomainName + @"\" + m_cMELRADEX.MELRADEX_GetLogonId() + ", Machine=" + Environment.MachineName + ", Cluster=" + MELRADEXBase.LocalMachineClusterName + ", DebugMode=" + m_cMELRADEX.DebugMode.ToString() + Environment.NewLine + "TraceFile='" + m_LogFullPath + "'" + Environment.NewLine + "OS Version=" + Environment.OSVersion.VersionString + ", " + m_cMELRADEX.GetOperatingSystemName(0, 0, false) + ", Processor Count=" + Environment.ProcessorCount.ToString() + ", x64 mode=" + m_cMELRADEX.Is_x64Mode.ToString() + ", .Net Ver=" + Environment.Version.ToString() + Environment.NewLine + "PlatForm=" + Environment.OSVersion.Platform.ToString() + ", OSDescription=" + System.Runtime.InteropServices.RuntimeInformation.OSDescription + ", FrameworkDescription=" + System.Runtime.InteropServices.RuntimeInformation.FrameworkDescription + ", OSArchitecture=" + System.Runtime.InteropServices.RuntimeInformation.OSArchitecture.ToString() + ", ProcessArchitecture=" + System.Runtime.InteropServices.RuntimeInformation.ProcessArchitecture.ToString() + Environment.NewLine + string.Format("CurrentCulture={0}, CurrentUICulture={1}, CultureName={2}, UICultureName={3}", System.Threading.Thread.CurrentThread.CurrentCulture.EnglishName, System.Threading.Thread.CurrentThread.CurrentUICulture.EnglishName, System.Threading.Thread.CurrentThread.CurrentCulture.Name, System.Threading.Thread.CurrentThread.CurrentUICulture.Name) + Environment.NewLine + "CommandLine=" + Environment.CommandLine + Environment.NewLine + "Local times displayed. ");
					if (!string.IsNullOrWhiteSpace(this.Title))
					{
						m_LogWriter.WriteLine(Environment.NewLine + "Title=" + this.Title);
					}

					if (!this.m_SplittingTrace)
					{
						m_LogWriter.WriteLine(Environment.NewLine + "LogStart from: " + Environment.NewLine + MELRADEXBase.StackTrace(true, 2));
					}
				}

				// Forces the next line through WriteLineToOutput to start with a header.
				m_LastDateDisplayed = MELRADEXBase.DBDateZero;
			}
			catch (Exception e)
			{
				// On failure the ring is switched off as well and the writer is closed, so the log
				// ends up inactive.
				m_WrapTraceNext = -1;
				this.m_LogFileSize = 0;
				CloseLogFile();
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.OpenLogFile error: " + Environment.NewLine + e.ToString(), false);
			}
		}

		/// <summary>
		/// Writes the "Log Closed" line, writes out all buffered lines, waits up to 60 seconds in
		/// 100 ms steps for the writer's queue to empty, then disposes the writer. The finally
		/// block sets the writer to null even after an error.
		/// </summary>
		private void CloseLogFile()
		{
			try
			{
				if ((m_LogWriter != null))
				{
					if (m_GenerateInfoLines)
					{
						m_LogWriter.WriteLine(string.Format("{0:HH:mm:ss.fff} Log Closed. {0:yyyy-MM-dd} ", DateTime.Now) + new string('=', 60));
					}

					// The buffered lines come after the "Log Closed" line but go through the
					// writer before it is disposed.
					FlushBufferedLinesAllThreads();

					var TimeOut = DateTime.UtcNow.AddSeconds(60);
					while (DateTime.UtcNow < TimeOut)
					{
						if (m_LogWriter.MsgQueueIsEmpty)
						{
							break;
						}
						Thread.Sleep(100);
					}
					m_LogWriter.Dispose();
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.CloseLogFile error: " + Environment.NewLine + e.ToString(), false);
			}
			finally
			{
				m_LogWriter = null;
				this.m_LogFileSize = 0;
			}
		}

		public void LogStop()
		{
			try
			{
				// FlushBufferedLinesAllThreads and the BufferedLinesMax setter take the same mutex
				// again; because the Mutex can be re-entered, this thread does not block.
				this.m_LogLock.WaitOne();
				FlushBufferedLinesAllThreads();
				// The setter acts on the current task only: it sets its buffer limit to 0 and
				// flushes its queue.
				this.BufferedLinesMax = 0;
				// Outside a split, the size limit goes back to its default and all task options
				// are dropped, including their stopwatches.
				if (!m_SplittingTrace)
				{
					m_LogSizeLimit = m_MaxLogFileSize;
					this.m_TaskOptionList.Clear();
				}
				this.m_LogFileSize = 0;
				// A running ring is thrown away without being written.
				if (m_WrapTraceNext != -1)
				{
					m_WrapTrace = new string[] { };
					m_WrapTraceStart = 0;
					m_WrapTraceNext = -1;
				}

				// A log that had only a ring ends here.
				if ((m_LogWriter == null))
				{
					return;
				}

				if (m_GenerateInfoLines && !m_SplittingTrace)
				{
					m_LogWriter.WriteLine(Environment.NewLine + "LogStop from: " + Environment.NewLine + MELRADEXBase.StackTrace(true, 2));
				}

				CloseLogFile();
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.LogStop error: " + Environment.NewLine + e.ToString(), false);
				CloseLogFile();
				m_WrapTrace = new string[] { };
				m_WrapTraceStart = 0;
				m_WrapTraceNext = -1;
			}
			finally
			{
				this.m_LogFileSize = 0;
				this.m_LogLock.ReleaseMutex();
			}
		}
		/// <summary>
		/// This is a bridge for when we go back to .Net for long filenames
		/// </summary>
		/// <param name="Message"></param>
		/// <remarks></remarks>
		public void InsertMsgString(string Message)
		{
			InsertMsg(Message, true, true);
		}

		/// <summary>
		/// Writes a line. IndentLevel indents it by that many more steps of 4; ForceFlush writes the
		/// lines the task holds back (BufferedLinesMax) out with it.
		/// </summary>
		public void InsertMsg(string Message, bool AutoIndent = true, bool AllowWrap = true, bool ForceFlush = false, int IndentLevel = 0)
		{
			if (!LogIsActive)
			{
				return;
			}

			// The per-thread switch is only checked with a file open; in ring mode every thread's
			// lines are recorded.
			if (LogIsOpen())
			{
				if (!this.WriteLogForThread)
				{
					return;
				}
			}
			try
			{
				// wait if the queue is full
				LogWriter.s_MsgsCanBeQueued.WaitOne(5000);
				this.m_LogLock.WaitOne(); // because the log file can be closed at any time by another thread
				TaskOptions TaskOption = null;
				// The first line of a task creates its options with the current thread's display
				// text.
				string TaskKey = this.m_cMELRADEX.CurrentTaskKey();
				if (!m_TaskOptionList.TryGetValue(TaskKey, out TaskOption))
				{
					TaskOption = new TaskOptions();
					TaskOption.TaskKey = TaskKey;
					TaskOption.ThreadIdDisplay = this.m_cMELRADEX.ThreadIdDisplay();
					m_TaskOptionList.Add(TaskKey, TaskOption);
				}
				int IndentPrefixLen;
				int FormatStrLen;

				// check for max log file size
				if ((m_LogFileSize > m_LogSizeLimit && !this.m_FlushingBuffers))
				{
					FlushBufferedLinesAllThreads();
					BufferedLinesMax = 0;
					int SavedMaxBufferedLines = TaskOption.TaskBufferedLinesMax;
					// Kept true across LogStop and LogStart so that the task list and the size
					// limit survive, and no call-stack lines are written.
					m_SplittingTrace = true;
					m_LogWriter.WriteLine(string.Format("{0:HH:mm:ss.fff} {0:yyyy-MM-dd} === Splitting log due to large size ===", DateTime.Now));
					LogStop();
					m_LastDateDisplayed = MELRADEXBase.DBDateZero;
					bool NextGenerateInfoLines = m_GenerateInfoLines;
					bool NextIncludeDurations = this.m_IncludeDurations;
					LogStart(m_IncludeTimeStamp, NextIncludeDurations, NextGenerateInfoLines, 0);
					m_SplittingTrace = false;
					TaskOption.TaskBufferedLinesMax = SavedMaxBufferedLines;
				}
				this.InsertMsg_OutputLine.Clear();
				// Deltas are in KB (>> 10). A growth from 1,024,000 to 1,064,960 bytes is 40 KB,
				// which is at least 32, so the full line is written, with a blank line first only
				// from 256 KB. A smaller change prints a short line only when the growth is above
				// 8 KB, but the baselines are still updated.
				if (this.m_TraceMemory)
				{
					long MemoryDelta;
					long WrkSetDelta;
					var MemorySize = GC.GetTotalMemory(false);
					MemoryDelta = (MemorySize - this.InsertMsg_LastMemorySize) >> 10;
					var WrkSetSize = Environment.WorkingSet;
					WrkSetDelta = (WrkSetSize - this.InsertMsg_LastWrkSetSize) >> 10;
					if ((Math.Abs(MemoryDelta) >= 32 || Math.Abs(WrkSetDelta) >= 64))
					{
						if ((Math.Abs(MemoryDelta) >= 256))
						{
							this.InsertMsg_OutputLine.Append(Environment.NewLine);
						}

						this.InsertMsg_OutputLine.AppendFormat("---- Managed Memory Change={0:+#,##0;-#,##0}K, Managed Memory={1:n0}K, WorkingSet Change={2:+#,##0;-#,##0}K, WorkingSet={3:n0}K", MemoryDelta, MemorySize >> 10, WrkSetDelta, WrkSetSize >> 10);
						this.InsertMsg_OutputLine.Append(Environment.NewLine);
						this.InsertMsg_LastMemorySize = MemorySize;
						this.InsertMsg_LastWrkSetSize = WrkSetSize;
					}
					else if ((MemorySize != this.InsertMsg_LastMemorySize))
					{
						if ((MemoryDelta > 8))
						{
							this.InsertMsg_OutputLine.AppendFormat("---- Managed Memory Change={0:+#,##0;-#,##0}K, Managed Memory={1:n0}K", MemoryDelta, MemorySize >> 10);
							this.InsertMsg_OutputLine.Append(Environment.NewLine);
						}

						this.InsertMsg_LastMemorySize = MemorySize;
						this.InsertMsg_LastWrkSetSize = WrkSetSize;
					}
				}

				if ((LogHandleCount))
				{
					var Curr = Process.GetCurrentProcess();
					if ((Curr.HandleCount != this.InsertMsg_LastHandleCount))
					{
						this.InsertMsg_LastHandleCount = Curr.HandleCount;
						this.InsertMsg_OutputLine.AppendFormat("---- HandleCount={0:n0}, Threads.Count={1:n0}", Curr.HandleCount, Curr.Threads.Count);
						this.InsertMsg_OutputLine.Append(Environment.NewLine);
					}
				}

				// With AutoIndent, 3 stack entries and IndentLevel 1 give 3*4+2+4 = 18 spaces;
				// without AutoIndent the base is 2, and a negative IndentLevel counts as 0.
				IndentPrefixLen = 2;
				FormatStrLen = 0;
				if (AutoIndent)
				{
					IndentPrefixLen = m_cMELRADEX.MELRADEX_StackEntries * 4 + 2;
				}
				IndentPrefixLen += Math.Max(IndentLevel, 0) * 4;

				if (m_IncludeTimeStamp)
				{
					if ((this.m_IncludeDurations))
					{
						// 21 = 12 for "HH:mm:ss.fff" plus a space and an 8-wide duration; it is
						// added to the indent of continuation lines so they line up under the
						// message.
						FormatStrLen = 21;
						if (TaskOption.LastLineStopwatch == null)
						{
							InsertMsg_OutputLine.AppendFormat("{0:HH:mm:ss.fff}", DateTime.Now);
							this.InsertMsg_OutputLine.AppendFormat(" {0,8:0.000}", 0);
						}
						else
						{
							// The time since this task's previous line; a task's first line shows
							// 0.000. Up to 9000 ms it is shown as milliseconds; above that, 12,345
							// ms loses its 345 ms and shows as "00:00:12".
							var DurationMS = TaskOption.LastLineStopwatch.Elapsed.TotalMilliseconds;
							InsertMsg_OutputLine.AppendFormat("{0:HH:mm:ss.fff}", DateTime.Now);
							if (DurationMS <= 9000.0d)
							{
								this.InsertMsg_OutputLine.AppendFormat(" {0,8:0.000}", DurationMS);
							}
							else
							{
								var Dur = TimeSpan.FromMilliseconds(DurationMS);
								Dur -= TimeSpan.FromMilliseconds(Dur.Milliseconds);
								InsertMsg_OutputLine.AppendFormat(" {0,8}", Dur.ToString());
							}
						}
					}
					else
					{
						FormatStrLen = 8;
						InsertMsg_OutputLine.AppendFormat("{0:HH:mm:ss} ", DateTime.Now);
					}
				}
				

				// Restarted after the duration is read, so each duration covers the gap between
				// two lines of the same task.
				if (TaskOption.LastLineStopwatch == null)
				{
					TaskOption.LastLineStopwatch = new Stopwatch();
					TaskOption.LastLineStopwatch.Start();
				}
				else
				{
					TaskOption.LastLineStopwatch.Restart();
				}
				if (m_GenerateInfoLines)
				{
					this.InsertMsg_OutputLine.Append(new string(' ', IndentPrefixLen));
					// Each embedded line break is followed by enough spaces to put the next line
					// under the message column; without info lines the message is written as it
					// is.
					this.InsertMsg_OutputLine.Append(Message.Replace(Environment.NewLine, Environment.NewLine + new string(' ', IndentPrefixLen + FormatStrLen)));
				}
				else
				{
					this.InsertMsg_OutputLine.Append(Message);
				}
				// The thread display, log task id and session id are captured now, so a line that
				// is buffered and flushed later still carries its own identity.
				WriteLineToOutput(this.InsertMsg_OutputLine.ToString(), AllowWrap, TaskOption, TaskKey, m_cMELRADEX.ThreadIdDisplay(), m_cMELRADEX.LogTaskId, m_cMELRADEX.ThreadSessionId);
				// The queue is written out when it reaches its limit or when ForceFlush is set; it
				// only fills when that limit is above 0.
				if (TaskOption.TaskBufferedLines != null)
				{
					if ((TaskOption.TaskBufferedLines.Count >= TaskOption.TaskBufferedLinesMax) || ForceFlush)
					{
						FlushBufferedLines();
					}
				}
			}
			catch (ObjectDisposedException ObjDisposeException)
			{
				// Only the file is closed here; any other error below stops the whole log.
				CloseLogFile();
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.InsertMsg error: " + Environment.NewLine + e.ToString(), false);
				LogStop();
			}
			finally
			{
				this.m_LogLock.ReleaseMutex();
			}
		}

		public void MemoryStatsStart()
		{
			this.m_LogLock.WaitOne();
			this.m_TraceMemory = true;
			this.m_LogLock.ReleaseMutex();
		}

		public void MemoryStatsStop()
		{
			this.m_LogLock.WaitOne();
			this.m_TraceMemory = false;
			this.m_LogLock.ReleaseMutex();
		}

		/// <summary>
		/// True for a file only; a running ring does not count.
		/// </summary>
		public bool LogIsOpen()
		{
			return m_LogWriter != null;
		}
		/// <summary>
		/// Static; when false, the BufferedLinesMax setter stores 0, so lines go straight out.
		/// </summary>
		public static bool AllowBufferedLines { get; set; } = true;
		public bool MemoryStatsActive
		{
			get
			{
				this.m_LogLock.WaitOne();
				bool MemoryStatsActive = this.m_TraceMemory;
				this.m_LogLock.ReleaseMutex();
				return MemoryStatsActive;
			}
		}

		/// <summary>
		/// Keyed by MELRADEXThreadId. The getter gives true unless the thread has a false entry.
		/// Setting false creates the table on first use and adds an entry; setting true removes the
		/// entry, and the table stays once created.
		/// </summary>
		public bool WriteLogForThread
		{
			get
			{
				bool ThreadLogEnabled = false;
				lock (this.m_ThreadLoggingLock)
				{
					ThreadLogEnabled = true;
					if (m_ThreadLogging == null)
					{
						return ThreadLogEnabled;
					}

					bool ThreadFlag = true;
					if (m_ThreadLogging.TryGetValue(MELRADEXBase.MELRADEXThreadId, out ThreadFlag))
					{
						ThreadLogEnabled = ThreadFlag;
					}
				}
				return ThreadLogEnabled;
			}

			set
			{
				lock (this.m_ThreadLoggingLock)
				{
					if (this.m_ThreadLogging == null)
					{
						if (!value)
						{
							this.m_ThreadLogging = new Dictionary<int, bool>();
						}
					}

					if (this.m_ThreadLogging != null)
					{
						int ThreadId = MELRADEXBase.MELRADEXThreadId;
						if (this.m_ThreadLogging.ContainsKey(ThreadId))
						{
							this.m_ThreadLogging.Remove(ThreadId);
						}
						if (!value)
						{
							this.m_ThreadLogging.Add(ThreadId, value);
						}
					}
				}
			}
		}


		/// <summary>
		/// Per task. The getter gives 0 for a task with no options. Lowering the limit to the
		/// queue's count or below flushes it, so 0 writes out everything held. For a task without
		/// options, a value of 0 or less creates nothing.
		/// </summary>
		public int BufferedLinesMax
		{
			get
			{
				try
				{
					this.m_LogLock.WaitOne();
					string TaskKey = this.m_cMELRADEX.CurrentTaskKey();
					TaskOptions Options = null;
					if (!m_TaskOptionList.TryGetValue(TaskKey, out Options))
					{
						// TaskKey was not found
						return 0;
					}
					else
					{
						return Options.TaskBufferedLinesMax;
					}
				}
				catch (Exception ex)
				{
					throw;
				}
				finally
				{
					this.m_LogLock.ReleaseMutex();
				}
			}
			set
			{

				try
				{
					this.m_LogLock.WaitOne();
					if (!AllowBufferedLines)
					{
						value = 0;
					}
					string TaskKey = this.m_cMELRADEX.CurrentTaskKey();
					TaskOptions Options = null;
					if (m_TaskOptionList.TryGetValue(TaskKey, out Options))
					{
						if (Options.TaskBufferedLines == null)
						{
							// The queue is created on first use with the limit as its starting
							// capacity.
							Options.TaskBufferedLines = new Queue<SavedLine>(value);
						}
						Options.TaskBufferedLinesMax = value;
						if (value <= Options.TaskBufferedLines.Count)
						{
							FlushBufferedLines();
						}
					}
					else
					{
						if (value > 0)
						{
							Options = new TaskOptions();
							Options.TaskKey = TaskKey;
							Options.ThreadIdDisplay = this.m_cMELRADEX.ThreadIdDisplay();
							Options.TaskBufferedLines = new Queue<SavedLine>(value);
							Options.TaskBufferedLinesMax = value;
							m_TaskOptionList.Add(TaskKey, Options);
						}
					}
				}
				catch (Exception ex)
				{
					throw;
				}
				finally
				{
					this.m_LogLock.ReleaseMutex();
				}
			}
		}
		/// <summary>
		/// One held-back line with the identity of its origin, so a flush run from another thread
		/// still writes headers for the original task.
		/// </summary>
		private class SavedLine
		{
			public string LogTaskId { get; set; }
			public string SessionId { get; set; }
			public string TaskKey { get; set; }
			public string ThreadIdDisplay { get; set; }
			public string LogLine { get; set; }
		}
		/// <summary>
		/// Per task: its queue and limit, its display text, and the stopwatch that times the gap
		/// since its last line.
		/// </summary>
		private class TaskOptions
		{
			public Queue<SavedLine> TaskBufferedLines { get; set; }
			public int TaskBufferedLinesMax { get; set; }
			public string TaskKey { get; set; }
			public string ThreadIdDisplay { get; set; }
			public Stopwatch LastLineStopwatch { get; set; }
		}
		private Dictionary<string, TaskOptions> m_TaskOptionList = new Dictionary<string, TaskOptions>(StringComparer.Ordinal);
		/// <summary>
		/// 0 seconds makes every non-empty queue eligible.
		/// </summary>
		public void FlushBufferedLinesAllThreads()
		{
			this.FlushBufferedLinesSince(0);
		}

		/// <summary>
		/// Skips any task whose last line is younger than OldestWrite seconds: with 5, a task that
		/// wrote 2 s ago stays buffered. Lines go through WriteLineToOutput with null options so
		/// they are not queued again. When the log is inactive they are still taken off and
		/// dropped. A summary line gives the count for each task.
		/// </summary>
		internal void FlushBufferedLinesSince(double OldestWrite)
		{
			try
			{
				this.m_LogLock.WaitOne();
				this.m_FlushingBuffers = true;
				foreach (KeyValuePair<string, TaskOptions> KVP in m_TaskOptionList)
				{
					if ((KVP.Value.TaskBufferedLines == null || KVP.Value.TaskBufferedLines.Count == 0))
					{
						// skip this one, no lines stored.
						continue;
					}
					else if ((KVP.Value.LastLineStopwatch != null))
					{
						if ((KVP.Value.LastLineStopwatch.Elapsed.TotalSeconds < OldestWrite))
						{
							// skip this one, last line was written too recently.
							continue;
						}
					}
					int Count = 0;
					string LogTaskId = "";
					string SessionId = "";
					string ThreadIdDisplay = KVP.Value.ThreadIdDisplay;
					// flush this log
					while ((KVP.Value.TaskBufferedLines.Count > 0))
					{
						var Line = KVP.Value.TaskBufferedLines.Dequeue();
						this.BufferedLineCount -= 1;
						Count += 1;
						if (LogIsActive)
						{
							LogTaskId = Line.LogTaskId;
							SessionId = Line.SessionId;
							ThreadIdDisplay = Line.ThreadIdDisplay;
							WriteLineToOutput(Line.LogLine, true, null, Line.TaskKey, Line.ThreadIdDisplay, Line.LogTaskId, Line.SessionId);
						}
					}
					if ((Count > 0 && LogIsActive && m_GenerateInfoLines))
					{
						// The summary uses the identity of the last line flushed, so it shows
						// under that task's header.
						WriteLineToOutput(string.Format("{0:HH:mm:ss} FlushBufferedLinesSince flushed {1:n0} lines for TaskKey={2}", DateTime.Now, Count, KVP.Key), true, null, KVP.Key, ThreadIdDisplay, LogTaskId, SessionId);
					}
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.FlushBufferedLinceSince error: " + Environment.NewLine + e.ToString(), false);
				CloseLogFile();
			}
			finally
			{
				this.m_FlushingBuffers = false;
				this.m_LogLock.ReleaseMutex();
			}
		}

		public void FlushBufferedLines()
		{
			FlushBufferedLines(m_cMELRADEX.CurrentTaskKey());
		}

		private void FlushBufferedLines(string TaskKey)
		{
			// m_LogLock is null after Dispose, and this method then does nothing.
			if (m_LogLock == null)
			{
				return;
			}
			try
			{
				// we need separate buffered lines by thread so that we can change the Thread on the open and close trace lines so that open/close thread id can be used for filtering or for sorts on columns
				m_LogLock.WaitOne(); // because we modify the msg queue or write to file
				if (String.IsNullOrEmpty(TaskKey))
				{
					TaskKey = m_cMELRADEX.CurrentTaskKey();
				}

				TaskOptions Options = null;
				if (!m_TaskOptionList.TryGetValue(TaskKey, out Options))
				{
					// buffer not found, skip processing
					return;
				}
				if (Options.TaskBufferedLines == null)
				{
					return;
				}
				if (Options.TaskBufferedLines.Count == 0)
				{
					return;
				}
				while ((Options.TaskBufferedLines.Count > 0))
				{
					var Line = Options.TaskBufferedLines.Dequeue();
					this.BufferedLineCount -= 1;
					if (LogIsActive)
					{
						WriteLineToOutput(Line.LogLine, true, null, Line.TaskKey, Line.ThreadIdDisplay, Line.LogTaskId, Line.SessionId);
					}
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.FlushBufferedLines error: " + Environment.NewLine + e.ToString(), false);
				CloseLogFile();
			}
			finally
			{
				if (m_LogLock != null)
				{
					m_LogLock.ReleaseMutex();
				}
			}
		}

		/// <summary>
		/// Every caller shown takes m_LogLock first. With options given and a limit above 0, the
		/// line is only queued. Otherwise a header may be written, and then the line goes to the
		/// file or, with AllowWrap, into the ring.
		/// </summary>
		private void WriteLineToOutput(string OutputString, bool AllowWrap, TaskOptions ThreadOptions, string TaskKey, string ThreadIdDisplay, string LogTaskId, string SessionId)
		{

			try
			{
				if (ThreadOptions != null)
				{ // don't buffer when ThreadOptions=Nothing (When emptying buffer to file)
					if (ThreadOptions.TaskBufferedLines != null)
					{
						if ((ThreadOptions.TaskBufferedLinesMax > 0))
						{
							// queue to thread buffered lines so that we don't block log writing due to waits
							SavedLine Line = new SavedLine()
							{ LogLine = OutputString, LogTaskId = LogTaskId, SessionId = SessionId, TaskKey = TaskKey, ThreadIdDisplay = ThreadIdDisplay };
							ThreadOptions.TaskBufferedLines.Enqueue(Line);
							this.BufferedLineCount += 1;
							return;
						}
					}
				}
				bool DateChanged;
				DateChanged = false;
				// A new day forces a header and resets the dump count that DumpWrapTrace checks.
				if (DateTime.Today != m_LastDateDisplayed)
				{
					m_LastDateDisplayed = DateTime.Today;
					DateChanged = true;
					m_NumWrapTraces = 0;
				}
				// A session id of one space writes nothing while a file is open; in ring mode such
				// a line is still recorded.
				if (SessionId == " " && LogIsOpen())
				{
					return;
				}
				// With a session id, only a change of session starts a header; without one, a
				// change of task, of thread display, or of a non-empty log task id does.
				if (!String.IsNullOrWhiteSpace(SessionId))
				{
					if (SessionId != WriteLineToOutput_LastSessionId)
					{
						DateChanged = true;
					}
				}
				else if (TaskKey != WriteLineToOutput_LastTaskKey || // different task
				WriteLineToOutput_LastThreadIdDisplay != ThreadIdDisplay || // different thread
				(!String.IsNullOrWhiteSpace(LogTaskId) && LogTaskId != WriteLineToOutput_LastLogTaskId)) // different LogTaskId
				{
					DateChanged = true;
				}
				if (DateChanged)
				{
					WriteLineToOutput_LastSessionId = SessionId;
					WriteLineToOutput_LastTaskKey = TaskKey;
					WriteLineToOutput_LastThreadIdDisplay = ThreadIdDisplay;
					WriteLineToOutput_LastLogTaskId = LogTaskId;
				}
				if (DateChanged && m_GenerateInfoLines)
				{
					this.WriteLineToOutput_OutputLine.Clear();
					if (m_IncludeDurations)
					{
						// For example "-- Time --     ms dur  --- yyyy-MM-dd UTC offset
						// TaskKey=key, thread" and a row of dashes. The thread name comes from the
						// thread running this call, which during a flush is the flushing thread.
						WriteLineToOutput_OutputLine.AppendFormat(Environment.NewLine + "-- Time --     ms dur  --- {0:yyyy-MM-dd} ", m_LastDateDisplayed);

					}
					else
					{
						if (m_IncludeTimeStamp)
						{
							WriteLineToOutput_OutputLine.AppendFormat(Environment.NewLine + "-- Time --     {0:yyyy-MM-dd} ", m_LastDateDisplayed);
						}
					}
					WriteLineToOutput_OutputLine.AppendFormat("UTC {0} ", System.TimeZoneInfo.Local.GetUtcOffset(DateTime.Now));
					if (!String.IsNullOrWhiteSpace(LogTaskId))
					{
						WriteLineToOutput_OutputLine.AppendFormat("LogTaskId={0} ", LogTaskId);
					}
					if (String.IsNullOrWhiteSpace(SessionId))
					{
						WriteLineToOutput_OutputLine.AppendFormat("TaskKey={0}, {1}", TaskKey, ThreadIdDisplay);
						var thr = System.Threading.Thread.CurrentThread;

						if (!String.IsNullOrWhiteSpace(thr.Name))
						{
							WriteLineToOutput_OutputLine.AppendFormat(", {0}", thr.Name);
						}
						WriteLineToOutput_OutputLine.Append(" ");
					}
					else
					{
						WriteLineToOutput_OutputLine.AppendFormat("SessionId={0} ", SessionId);
					}

					WriteLineToOutput_OutputLine.Append(new string('-', 30) + Environment.NewLine);

					if ((LogIsOpen()))
					{
						this.m_LogWriter.WriteLine(WriteLineToOutput_OutputLine.ToString());
						// The header already ends with a line break, so WriteLine adds a blank
						// line after it; the 2 counts the line end.
						this.m_LogFileSize += WriteLineToOutput_OutputLine.ToString().Length + 2;
					}
					else if (m_WrapTraceNext > -1)
					{
						m_WrapTrace[m_WrapTraceNext] = WriteLineToOutput_OutputLine.ToString();
						// Ring step: write at Next, advance Next, and push Start forward when they
						// meet, so the oldest line drops out.
						m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext);
						if (m_WrapTraceNext == m_WrapTraceStart)
						{
							m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart);
						}
						// Header lines are queued in wrap trace, but don't need to be written because OpenLogFileLogStart does it.
					}
					WriteLineToOutput_OutputLine.Length = 0;
				}

				if ((LogIsOpen()))
				{
					m_LogWriter.WriteLine(OutputString);
					m_LogFileSize += OutputString.Length + 2;
				}
				else if (m_WrapTraceNext > -1 & AllowWrap)
				{
					m_WrapTrace[m_WrapTraceNext] = OutputString;
					m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext);
					if (m_WrapTraceNext == m_WrapTraceStart)
					{
						m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart);
					}
					// don't add header to file size because it is queued to wrap trace, and adding it to filesize could force a close
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.WriteLineToOutput error: " + Environment.NewLine + e.ToString(), false);
				LogStop();
			}
		}

		/// <summary>
		/// Writes out the current task's queue and drops its options, so the next line of that task
		/// starts a new stopwatch. Errors are ignored.
		/// </summary>
		internal void TaskRelease()
		{
			/// <summary>
			/// Call this if you Task id goes away so that the buffered lines can be flushed
			/// </summary>
			/// <remarks></remarks>
			try
			{
				m_LogLock.WaitOne();
				var TaskKey = this.m_cMELRADEX.CurrentTaskKey();
				TaskOptions Options = null;
				// only if didn't already close
				if ((m_TaskOptionList.TryGetValue(TaskKey, out Options)))
				{
					FlushBufferedLines();
					m_TaskOptionList.Remove(TaskKey);
				}
			}
			catch (Exception e)
			{
				// ignore
			}
			finally
			{
				if (m_LogLock != null)
				{
					this.m_LogLock.ReleaseMutex();
				}

			}

		}

		/// <summary>
		/// As TaskRelease, but for a given task key; an empty key means the current task.
		/// </summary>
		internal void ThreadRelease(string TaskKey)
		{
			/// <summary>
			/// Call from finally in each thread that opens logging so that if normally closed, lines will need to be flushed.
			/// </summary>
			/// <remarks></remarks>
			if (m_LogLock == null)
			{
				return;
			}
			try
			{
				m_LogLock.WaitOne();
				if (String.IsNullOrEmpty(TaskKey))
				{
					TaskKey = this.m_cMELRADEX.CurrentTaskKey();
				}
				TaskOptions Options = null;
				// only if didn't already close
				if ((m_TaskOptionList.TryGetValue(TaskKey, out Options)))
				{
					FlushBufferedLines(TaskKey);
					m_TaskOptionList.Remove(TaskKey);
				}
			}
			catch (Exception e)
			{
				// ignore
			}
			finally
			{
				if (m_LogLock != null)
				{
					m_LogLock.ReleaseMutex();
				}
			}
		}

		/// <summary>
		/// Steps around the ring: with 3 slots, 0 → 1 → 2 → 0.
		/// </summary>
		private int CalcNextWrapIndex(int CurIndex)
		{
			int NextIndex = CurIndex + 1;
			if (NextIndex > m_WrapTrace.GetUpperBound(0))
			{
				NextIndex = 0;
			}
			return NextIndex;
		}

		/// <summary>
		/// If we wrap the trace file, then we would like the new file to have the previous trace in it.
		/// we would have also wanted to start a new file because of size
		/// </summary>
		/// <remarks></remarks>
		public void DumpWrapTrace(bool ContinueTrace = false)
		{
			FlushBufferedLinesAllThreads();
			if (LogIsOpen())
			{ // already open
				return;
			}

			if (m_LogLock == null)
			{
				return;
			}
			try
			{
				this.m_LogLock.WaitOne();
				// Switches logging back on for the calling thread.
				this.WriteLogForThread = true;
				if (m_WrapTraceNext == -1)
				{
					return; // wrap log not started or already open
				}

				m_NumWrapTraces += 1;
				if (m_NumWrapTraces >= 100)
				{
					ContinueTrace = true;
				}

				OpenLogFile();
				if (this.m_GenerateInfoLines && ! ContinueTrace)
				{
					m_LogWriter.WriteLine("--Wrap trace of saved events--");
					m_LogWriter.WriteLine("DumpWrapTrace celled from: " + MELRADEXBase.StackTrace(true, 1));
				}
				for (int i = m_WrapTraceStart; i != m_WrapTraceNext; i = CalcNextWrapIndex(i))
				{
					m_LogWriter.WriteLine(m_WrapTrace[i]);
				}

				m_LogWriter.WriteLine("");
				// Setting both indexes to 0 empties the ring but keeps its array and size.
				m_WrapTraceStart = 0;
				m_WrapTraceNext = 0;
				if ((ContinueTrace))
				{
					m_WrapTrace = new string[] { };
					m_WrapTraceStart = 0;
					m_WrapTraceNext = -1;
				}
				else
				{
					CloseLogFile();
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.DumpWrapTrace error: " + Environment.NewLine + e.ToString(), false);
				CloseLogFile();
				// After a failure both the file and the ring are gone, so the log is inactive.
				m_WrapTraceNext = -1;
				m_LogFileSize = 0;
				m_WrapTrace = new string[] { };
			}
			finally
			{
				if (m_LogLock != null)
				{
					this.m_LogLock.ReleaseMutex();
				}
			}
		}

		public void Dispose()
		{
			Dispose(false);
		}

		/// <summary>
		/// Only the call with FromFinalize false does any work: it stops the log, disposes the
		/// mutex and sets the mutex and the thread and task tables to null. After that the flush,
		/// release and dump methods test m_LogLock for null and return.
		/// </summary>
		protected virtual void Dispose(bool FromFinalize)
		{
			try
			{
				if ((!FromFinalize))
				{
					if ((this.m_LogLock != null))
					{
						this.LogStop();
						if ((this.m_LogLock != null))
						{
							this.m_LogLock.WaitOne();
							this.m_LogLock.Dispose();
							this.m_LogLock = null;
						}
						m_ThreadLogging = null;
						m_TaskOptionList = null;
					}
				}
			}
			catch (Exception e)
			{
				m_cMELRADEX.SPI_LogEvent("MELRADEXLog.Dispose error: " + Environment.NewLine + e.ToString(), false);
			}
		}
	}

}
