/*
 * Deletes aged trace log files under a folder named on the command line. Recent files are kept,
 * and in most name groups the earliest old file survives while the group still has recent files.
 * Main installs the tracing singleton, then calls ProcessCommandLine, which writes the shared
 * static fields FolderWithTraces and OldestToKeep and sets the trace mode. Main then scans,
 * chooses and deletes the files. ProcessCommandLine must run before the scan because the scan
 * reads those fields.
 */
namespace SPITrimTracing
{
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Linq;
	using System.Resources;
	using System.Text;

	class Program
	{
		private static string ModuleName = "Program";
		private static string FolderWithTraces;
		/// <summary>
		/// Default cutoff is 48 hours before start; /D replaces it, and files written at or after
		/// it are never queued for deletion.
		/// </summary>
		private static DateTime OldestToKeep = DateTime.UtcNow.AddHours(-48);
		static void Main(string[] args)
		{
			LandaRia.MELRADEXBase.ProductIds ProductId = LandaRia.MELRADEXBase.ProductIds.NotSet;
			string ProductName;
			string FileVersion;
			ProductName = "SPI";
			FileVersion = MELRADEXBaseSource.MELRADEX_AssemblyFileVersion();
			// The singleton is set before any other use because the getter would otherwise create
			// a default instance, and the setter ignores later replacements.
			MELRADEXBaseSource.cMELRADEX = new LandaRia.MELRADEXBase(ProductName, ProductId, MELRADEXBaseSource.MELRADEX_ProductVersion(), FileVersion, false, LandaRia.MELRADEXBase.MELRADEXProgramIds.StartupLogger);
			MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = false;
			MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = "TraceTrimming";
			// Tracing starts at once so that command-line parsing is traced; ProcessCommandLine
			// later restarts or stops it according to /T.
			MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);
			int FilesDeleted = 0;
			int EH = 0;
			try
			{
				EH = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".Main", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);
				// These early returns still run the finally block, which logs zero files deleted
				// and closes the trace scope.
				if (!ProcessCommandLine())
				{
					return;
				}
				if (string.IsNullOrEmpty(FolderWithTraces))
				{
					return;
				}
				if (!Directory.Exists(FolderWithTraces))
				{
					return;
				}

				DirectoryInfo diFolder = new DirectoryInfo(FolderWithTraces);
				// The search is recursive, and sorting by full path places files with the same
				// name prefix in the same folder next to each other, which the grouping below
				// depends on.
				IEnumerable<FileInfo> EnumFiles = diFolder.EnumerateFiles("*.MELRADEX_Log", SearchOption.AllDirectories);
				List<FileInfo> DeleteList = new List<FileInfo>();
				List<FileInfo> FilesFound = EnumFiles.OrderBy(f => f.FullName).ToList();
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("{0:n0} log files will be examined. ", FilesFound.Count), true);
				}
				string PrimaryName = "";
				FileInfo UnhandledFile = null;
				// Files are grouped by the name text before the first space. In a group that is
				// not HubScanVol, the first old file is held in UnhandledFile and later old files
				// are queued. A later recent file clears the hold so the first file survives;
				// otherwise the held file is queued when a new group begins. Example: A 1 old, A 2
				// old, A 3 recent, B 1 old gives A 1 held, A 2 queued, A  3 releasing A 1, and B 1
				// held.
				foreach (var FI in FilesFound)
				{
					int spaceloc = FI.Name.IndexOf(" ");
					if (spaceloc == -1)
					{
						// A name without a space ends the current group and is itself never
						// queued.
						PrimaryName = "";
					}
					else
					{
						string NewName = FI.Name.Substring(0, spaceloc);
						if (NewName != PrimaryName)
						{
							if (UnhandledFile !=null)
							{
								DeleteList.Add(UnhandledFile);
							}
							PrimaryName = NewName;
							// HubScanVol groups hold nothing back, so each old file is queued
							// directly.
							if (NewName.Contains("HubScanVol"))
							{
								if (FI.LastWriteTimeUtc >= OldestToKeep)
								{
									UnhandledFile = null;
								}
								else
								{
									DeleteList.Add(FI);
								}
							}
							else
							{
								if (FI.LastWriteTimeUtc >= OldestToKeep)
								{
									// When the first file of a group is recent, nothing is held
									// and later old files of the group are queued outright.
									continue;
								}
								UnhandledFile = FI;
							}

						}
						else
						{
							if (FI.LastWriteTimeUtc >= OldestToKeep)
							{
								UnhandledFile = null;
							}
							else
							{
								DeleteList.Add(FI);
							}
						}
					}
				}
				// Each deletion has its own try, so one failed file does not stop the rest, and
				// FilesDeleted counts only successes.
				foreach (var D in DeleteList)
				{
					try
					{
						File.Delete(D.FullName);
						FilesDeleted += 1;
						if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
						{
							MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("ModDate={0:yyyy-MM-dd HH:mm:ss} deleted {1}", D.LastWriteTime, D.FullName), true);
						}
					}
					catch (Exception e)
					{
						MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, LandaRia.MELRADEXBase.EventSeverity.NA, LandaRia.MELRADEXBase.EventCategory.Appl, e);
						if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
						{
							MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Failed to delete ModDate={0:yyyy-MM-dd HH:mm:ss}, {1}", D.LastWriteTime, D.FullName) + Environment.NewLine + "    " 
								+ LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXBaseSource.cMELRADEX.MELRADEXErr_LastException), true);
						}
					}
				}
			}
			catch (Exception e)
			{
				// The exception is rethrown after it is attached, once finally has logged the
				// count and exited the trace scope.
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(e, "", "");
				throw;
			}
			finally
			{
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("{0:n0} files deleted. ", FilesDeleted), true);
				}
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EH);
			}
		}

		/// <summary>
		/// Returns false on any invalid switch or exception, which makes Main stop before scanning.
		/// </summary>
		private static bool ProcessCommandLine()
		{
			string cmd = null;
			string cmdOrig = null;
			string cmdText = null;
			string Operand = null;
			string OperandValue = null;
			StringBuilder sbError = new StringBuilder(512);
			bool logging = false;
			bool debug = false;
			string VolPath = "";
			int EH = 0;
			try
			{
				EH = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".ProcessCommandLine", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);
				cmd = System.Environment.CommandLine.Trim(' ');
				cmdOrig = cmd;
				// Removes the first token, the program path, from cmd before the loop reads
				// switches.
				Operand = Convert.ToString(MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref cmd, " ")).Trim(' ');
				MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands = " + cmd, true, true);
				while ((!string.IsNullOrEmpty(cmd)))
				{
					Operand = Convert.ToString(MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref cmd, " ")).Trim(' ');
					if ((!string.IsNullOrEmpty(Operand)))
					{
						// The switch is the first two characters uppercased, and the value is the
						// text after them up to a space, so "/d72" gives "/D" and "72".
						cmdText = LandaRia.MELRADEXBase.Left(Operand, 2).ToUpper();
						if (Operand.Length > 2)
						{
							string sOperand = LandaRia.MELRADEXBase.Mid(Operand, 3);
							OperandValue = Convert.ToString(MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref sOperand, " ")).Trim(' ');
						}
						else
						{
							OperandValue = "";
						}

						switch (cmdText)
						{
							case "/T":
								// /TW selects buffered tracing with 1000, bare /T selects tracing
								// with 0, and any other value is an error.
								if (OperandValue.ToUpper() == "W")
								{
									debug = true;
								}
								else if (string.IsNullOrEmpty(OperandValue))
								{
									logging = true;
								}
								else
								{
									sbError.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2825), cmdText, OperandValue));
									sbError.Append("\r\n");
								}
								break;
							case "/P":
								// A second /P is reported as an error, and the first path is kept.
								if ((VolPath ?? "").Length > 0)
								{
									sbError.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2838), cmdText));
									sbError.Append("\r\n");
								}
								else
								{
									VolPath = OperandValue;
								}
								break;
							case "/D":
								double hours = 0;
								if (double.TryParse(OperandValue, out hours))
								{
									// The cutoff counts back from now in hours; fractions parse,
									// so /D0.5 keeps only the last half hour.
									OldestToKeep = DateTime.UtcNow.AddHours(-hours);
								}
								else
								{
									sbError.AppendFormat("Invalid value for /D of '{0}'", OperandValue);
									sbError.Append("\r\n");
								}
								break;
							default:
								sbError.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2841), Operand));
								sbError.Append("\r\n");
								break;
						}
					}
				}
				if (VolPath.Length > 0)
				{
					FolderWithTraces = MELRADEXBaseSource.cMELRADEX.MELRADEX_BackslashAtEnd(VolPath);
				}
				if (logging)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands = " + cmdOrig, true, true);
				}
				else
				{
					if (debug)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);
					}
					else
					{
						// Without /T the startup trace stops, so later LogIsActive checks skip
						// their messages, including the error list below.
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStop();
					}

				}

				if (sbError.Length > 0)
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(sbError.ToString(), true, true);
					}
					return false;
				}
				return true;
			}
			catch (Exception e)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(e, "", "");
				return false;                                                                           // Instruct the caller to discontinue processing with an error
			}
			finally { MELRADEXBaseSource.cMELRADEX.MELRADEXExit(EH); }
		}
	}
}
