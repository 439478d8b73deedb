/*
 * Startup helpers that bind the process to a caller's MELRADEXBase and prepare the service set.
 * ProcessCommandLine reads Environment.CommandLine and applies the tracing, log-folder and debug
 * switches to the shared instance. It then starts logging and shows every bad switch in a single
 * message box. GetConfiguredComServiceSet builds a ValriRia configuration object and stores the
 * resulting ComServiceSet in ClientConfigGlobals.ServiceSet, which LocalServiceConfig later reads
 * to create and cache the local service configuration. Both public methods assign
 * MELRADEXBaseSource.cMELRADEX first and wrap their work in MELRADEXEnter and MELRADEXExit.
 */
using System;
using System.Linq;
using System.Text;
using System.ServiceModel;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;
using ValriRiaLib;
using SPIComServiceSetLib;
using GalbeTec;

namespace SelriTo
{
    public class AppInitUtil
    {
        private const string ModuleName = "AppInitUtil";

        /// <summary>
        /// Returns true only when every switch parsed and nothing threw, so callers can stop
        /// startup on false. Switch errors are collected rather than thrown, so later switches
        /// still take effect even after an earlier one fails.
        /// </summary>
        public static bool ProcessCommandLine(MELRADEXBase clMELRADEX)
        {
            bool ProcessCommandLineReturn = false;

            string strOperand = null;
            string strOption = null;
            string strOptionValue = null;
            // Stays empty unless /P supplies a folder, and is written to LogFolder after the loop
            // either way.
            string myLogFolder = "";
            // /TW and a bare /T are only recorded here. Logging starts once after the loop, and
            // write-through wins when both switches appear.
            bool myWriteOp = false;
            bool noGUI = false;
            System.Text.StringBuilder ParseErrors = new System.Text.StringBuilder(512);

            string CmdOperands = null;
            string CmdLine = null;


            ProcessCommandLineReturn = false;

            // This must come before anything reads cMELRADEX. Otherwise the getter creates the
            // default instance and this assignment is ignored.
            MELRADEXBaseSource.cMELRADEX = clMELRADEX; // this is done in the private application framework, but not MFT Error Check

            // Stays 0 if MELRADEXEnter throws, and the finally block still passes it to
            // MELRADEXExit.
            int MELRADEXEnterId = 0;

            try
            {
                MELRADEXEnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("AppInitUtil.ProcessCommandLine", MELRADEXBase.EnterExitTraceLevels.Quiet);

                // Process command line options

                CmdOperands = Environment.CommandLine;
                // The untouched text is kept for the final "Command Line:" log entry, because
                // parsing consumes CmdOperands through the ref argument.
                CmdLine = CmdOperands;
                // The loop below relies on each call removing text from CmdOperands. This first
                // result is overwritten unused, which drops the leading token, the program path in
                // Environment.CommandLine.
                strOperand = MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref CmdOperands, " ").Trim(); // blank will break out
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands: " + CmdOperands, true, true);
                }

                // Ends once the ref calls have used up CmdOperands. Operands that trim to empty
                // are skipped by the length check.
                while (CmdOperands.Length > 0)
                {
                    // gets each operand
                    strOperand = MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref CmdOperands, " ").Trim(); // blank will break out

                    if (strOperand.Length > 0)
                    {
                        // Only the first two characters select the switch, and they are
                        // uppercased, so "/tw" and "/TW" both give "/T".
                        strOption = MELRADEXBase.Left(strOperand, 2).ToUpper();
                        // Operands of two characters or fewer, such as "/D" or "/T", get an empty
                        // value, and the /T case relies on that to set noGUI.
                        if (strOperand.Length > 2)
                        {
                            string argstrOptionValue2 = MELRADEXBase.Mid(strOperand, 3, 0);
                            strOptionValue = MELRADEXBaseSource.cMELRADEX.MELRADEX_ParseDelimitedString(ref argstrOptionValue2, " ").Trim();
                        }
                        else
                        {
                            strOptionValue = "";
                        }

                        // Operands that don't start with one of the four listed prefixes go to
                        // default, which adds message 2841 naming the whole operand.
                        switch (strOption)
                        {
                            case "/A":
                                {
                                    // do nothing; no UI for Error Check
                                    break;
                                }

                            // Each /T value has its own effect. W, M and H are compared
                            // case-insensitively, and any other non-empty value adds message 2825
                            // with the switch and the value.
                            case "/T":
                                {
                                    // WriteThru trace file
                                    if (strOptionValue.ToUpper() == "W")
                                    {
                                        myWriteOp = true;
                                    }
                                    else if (strOptionValue.ToUpper() == "M")
                                    {
                                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.MemoryStatsStart();
                                    }
                                    else if (strOptionValue.ToUpper() == "H")
                                    {
                                        MELRADEXLog.LogHandleCount = true;
                                    }
                                    else if (strOptionValue.Length == 0)
                                    {
                                        noGUI = true;
                                    }
                                    else
                                    {
                                        // Message 2825 is fetched without inserts, so MELRADEX_Msg
                                        // returns its raw text and string.Format fills the
                                        // placeholders here.
                                        ParseErrors.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2825), strOption, strOptionValue));
                                        ParseErrors.Append(Environment.NewLine);
                                    }

                                    break;
                                }

                            case "/P":
                                {
                                    // Only the first /P with a non-empty folder is kept; a later
                                    // /P adds message 2838 and leaves that folder in place. An
                                    // empty first /P leaves the folder empty, so a later /P is
                                    // still accepted.
                                    if (myLogFolder.Length > 0)
                                    {
                                        ParseErrors.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2838), strOption));
                                        ParseErrors.Append(Environment.NewLine);
                                        break;
                                    }

                                    myLogFolder = strOptionValue;
                                    break;
                                }

                            case "/D":
                                {
                                    // MELRADEXBaseSource.AppPath reads DebugMode only when it
                                    // first computes its cached path, so this must run before the
                                    // first AppPath read to change that path.
                                    MELRADEXBaseSource.cMELRADEX.DebugMode = true;
                                    break;
                                }

                            default:
                                {
                                    // invalid switch, like this:  /APPR
                                    ParseErrors.Append(string.Format(MELRADEXBaseSource.MELRADEX_Msg(2841), strOperand));
                                    ParseErrors.Append(Environment.NewLine);
                                    break;
                                }
                        }
                    }
                }

                // Assigned before either LogStart call, so the folder from /P is already set when
                // logging begins.
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogFolder = myLogFolder;

                // Write-through (/TW) starts the log with 1000 and takes precedence over a bare
                // /T, which starts it with 0. With neither switch, this method starts no log.
                if (myWriteOp)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);
                else if (noGUI)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);

                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Command Line: " + CmdLine, true, true);

                // stack error messages and display as one message when done
                if (ParseErrors.Length > 0)
                {
                    // All collected errors appear in one box, and the method then returns false.
                    System.Windows.MessageBox.Show(ParseErrors.ToString());
                }
                else
                {
                    ProcessCommandLineReturn = true;
                }
            }
            catch (Exception ex)
            {
                // Exceptions are recorded and reported rather than rethrown, so the caller sees
                // only a false return.
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                ClientConfigGlobals.g_WPFThemes.DebugNotify(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(MELRADEXEnterId);
            }

            return ProcessCommandLineReturn;
        }

        private static ValriRiaLib.ServiceConfig _LocalServiceConfig;

        /// <summary>
        /// Created on first read from ClientConfigGlobals.ServiceSet and then reused for the rest
        /// of the process. ServiceSet is assigned by GetConfiguredComServiceSet, so that call has
        /// to come first.
        /// </summary>
        public static ValriRiaLib.ServiceConfig LocalServiceConfig
        {
            get
            {
                if (_LocalServiceConfig is null)
                {
                    _LocalServiceConfig = ClientConfigGlobals.ServiceSet.clsValriRia.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.LocalPopulate_WCFCert, MFTEnums.BindingTypes.BasicHTTP, MFTEnums.EncryptionTypes.Certificate, 0, MFTEnums.Server_ServiceConfigsFlags.LocalPopulate_WCFName);
                }

                return _LocalServiceConfig;
            }
        }

        /// <summary>
        /// Builds a new ClientConfigGlobals.ServiceSet on each call, replacing any earlier one, and
        /// returns it. Unlike ProcessCommandLine, a failure is recorded and then rethrown to the
        /// caller.
        /// </summary>
        public static ComServiceSet GetConfiguredComServiceSet(MELRADEXBase clsMELRADEX)
        {
            int MELRADEXEnterId = 0;
            // Assigned before MELRADEXEnter so that call runs on the caller's instance. The setter
            // ignores a different instance once one is already in place.
            MELRADEXBaseSource.cMELRADEX = clsMELRADEX;

            try
            {
                MELRADEXEnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("AppInitUtil.GetConfiguredComServiceSet", MELRADEXBase.EnterExitTraceLevels.Quiet);

                var clsValriRia = new ValriRia(MELRADEXBaseSource.cMELRADEX, MELRADEXBase.ProductIds.Empty); // main app may use standard or MFT so initial default of configured list
                clsValriRia.ForLocalConfigUtility = false; //  shared config opens on Active database
                clsValriRia.InitServiceConfig2(false, true); // main thread, quiet on a database error (it is up to the app)
                // Stored globally before returning, so LocalServiceConfig and the
                // SchedulerServiceItem properties that read ClientConfigGlobals.ServiceSet see
                // this set.
                ClientConfigGlobals.ServiceSet = new ComServiceSet(MELRADEXBaseSource.cMELRADEX, clsValriRia);

                return ClientConfigGlobals.ServiceSet;
            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                throw;
            }
            finally
            {
                // Runs even when MELRADEXEnter threw, in which case the id passed is still 0.
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(MELRADEXEnterId);
            }
        }
    }
}
