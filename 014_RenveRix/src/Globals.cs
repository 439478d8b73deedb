/*
 * Keeps application-wide state shared across windows: the theme, help topic, main window, the
 * loaded license object and the list of DatabaseData. SetWinOwner places a dialog over the main
 * window when that window is showing. LoadServerActivations joins this state: for every server of
 * every database it looks up each license summary's active machines by upper-cased server name. It
 * builds one display row per match, with status text, type, days and bytes remaining.
 * g_cMELRADEXLicense and g_DatabaseList must be filled before it is called, and it returns a
 * summary of counts through its ref argument.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using LandaRia;
using SPILicenseLib;
using GalbeTec;
using System.Windows;
using Telerik.Windows.Controls;
using System.Windows.Controls;

namespace RenveRix
{
    internal static class Globals
    {
        internal static WPFTheme g_WPFThemes = null;
        internal static string g_HelpTopicId = "";
        internal static MainWindow g_MainWindow = null;
        internal static SPILicense g_cMELRADEXLicense = null;
        /// <summary>
        /// The order of this list sets the row order in LoadServerActivations, which walks it
        /// database by database.
        /// </summary>
        internal static List<DatabaseData> g_DatabaseList = new List<DatabaseData>();
        private const string ModuleName = "Globals";

        internal static void SetWinOwner(Window Win)
        {

            // WPF refuses an Owner window that has not been shown, so a hidden or absent main
            // window falls back to centering the dialog on screen.
            if (Application.Current.MainWindow != null && Application.Current.MainWindow.IsVisible == true)
            {
                Win.Owner = Application.Current.MainWindow;
            }
            else
            {
                Win.WindowStartupLocation = WindowStartupLocation.CenterScreen;
            }
        }

        /// <summary>
        /// Errors go to g_WPFThemes.DebugNotify rather than to the caller. On failure the caller
        /// keeps its previous ActivationsMsg and gets only the rows built before the error, so a
        /// null g_cMELRADEXLicense yields an empty list.
        /// </summary>
        public static List<ServerActivationItem> LoadServerActivations(ref string ActivationsMsg)
        {
            int MELRADEXEnterId = 0;
            List<ServerActivationItem> serverActivationList = new List<ServerActivationItem>();
            try
            {
                MELRADEXEnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".LoadServerActivations", MELRADEXBase.EnterExitTraceLevels.Diagnostics);

                int activeCnt = 0;
                int needsActivationCnt = 0;
                int expiredCnt = 0;
                int deactivationCnt = 0;

                var LicenseProductIds = g_cMELRADEXLicense.ProductsAllowingActivation;

                foreach (DatabaseData DBData in Globals.g_DatabaseList)
                {
                    foreach (ServerReference ServerRef in DBData.ServerList)
                    {
                        // The lookup uses the upper-cased name, so it finds only keys stored in
                        // upper case unless ActiveMachines compares without regard to case.
                        string ServerName = ServerRef.ServerName.ToUpperInvariant();

                        // A server active under several products gets one row per product; a
                        // summary with no ActiveMachines, or without this server, adds nothing.
                        foreach (var LicInfo in g_cMELRADEXLicense.LicenseSummaries)
                        {
                            SPILicense.SPI_ActiveMachine ASrv = null;
                            if (LicInfo.Value.ActiveMachines == null)
                                continue;
                            if (LicInfo.Value.ActiveMachines.TryGetValue(ServerName, out ASrv) == false)
                                continue;

                            MELRADEXBase.ProductIds ProductId = LicInfo.Key;
                            StringBuilder statusBldr = new StringBuilder(256);

                            ServerActivationItem ServerInfo = new ServerActivationItem();
                            ServerInfo.ComputerName = ServerRef.ServerName.ToUpperInvariant();
                            ServerInfo.DatabaseNumber = DBData.DatabaseNumber;
                            ServerInfo.FromPrimaryLicense = true;
                            ServerInfo.ServerId = ServerRef.ServerId;

                            // Status comes from the first case that matches: primary license
                            // (Activated or Deactivated, each counted), then the trial flag, then
                            // the temporary license (Needs Activation, which is counted, or
                            // Activation Optional), then the NeedsActivation flag alone
                            // (Referenced), and otherwise Activation Optional.
                            if (ASrv.FromPrimaryLicense == true)
                            {
                                if (ASrv.IsLicensed == true)
                                {
                                    activeCnt++;
                                    statusBldr.Append("Activated");
                                }
                                else if (ASrv.IsLicensed == false)
                                {
                                    statusBldr.Append("Deactivated");
                                    deactivationCnt++;
                                }
                            }
                            else if (((uint)ASrv.Flags & (uint)MELRADEXBase.ActivationFlags.TrialLicense) == (uint)MELRADEXBase.ActivationFlags.TrialLicense)
                            {
                                statusBldr.Append("Trial License");
                            }
                            else if (ASrv.FromTempLicense == true)
                            {
                                if (((uint)ASrv.Flags & (uint)MELRADEXBase.ActivationFlags.NeedsActivation) == (uint)MELRADEXBase.ActivationFlags.NeedsActivation)
                                {
                                    needsActivationCnt++;
                                    statusBldr.Append("Needs Activation");
                                }
                                else
                                {
                                    statusBldr.Append("Activation Optional");
                                }

                                // For the two product families checked here, a temporary
                                // activation with no server count gets a second status line when
                                // the product licenses workstations and the activation is on
                                // another machine; the current machine never gets it.
                                if (((ProductId == MELRADEXBase.ProductIds.UseLicenseTextResource_SS9orNewer ||
                                    ProductId == MELRADEXBase.ProductIds.SureSyncWindows) &&
                                    ASrv.ServerCount == 0) &&
                                    g_cMELRADEXLicense.LicenseSummary(ProductId).Workstations > 0 &&
                                    !ASrv.ComputerName.Equals(Environment.MachineName, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    statusBldr.Append("\r\n");
                                    statusBldr.Append("if launches jobs");
                                }
                            }
                            else if (((uint)ASrv.Flags & (uint)MELRADEXBase.ActivationFlags.NeedsActivation) == (uint)MELRADEXBase.ActivationFlags.NeedsActivation)
                            {
                                statusBldr.Append("Referenced");
                            }
                            else
                            {
                                statusBldr.Append("Activation Optional");
                            }

                            // Expiry needs a licensed activation with a set expiration date (not
                            // DBDateZero) on or before today, for a product that has temporary
                            // activation days; for example, an activated row that expired
                            // yesterday reads "Activated, License Expired".
                            if ((ASrv.IsLicensed && (ASrv.Expiration != MELRADEXBase.DBDateZero) && (ASrv.Expiration <= DateTime.Today) &&
                                g_cMELRADEXLicense.LicenseSummary(ProductId).TempActivationDays > 0))
                            {
                                if (statusBldr.Length > 0)
                                    statusBldr.Append(", ");
                                statusBldr.Append("License Expired");
                                expiredCnt++;
                            }
                            else if (ASrv.IsLicensed && ASrv.Limit1 > 0 && ASrv.Limit1Current >= ASrv.Limit1)
                            {
                                if(statusBldr.Length > 0)
                                    statusBldr.Append(", ");

                                statusBldr.Append("Limit Exceeded");
                                expiredCnt++;
                            }

                            ServerInfo.ProductId = ProductId;
                            ServerInfo.FromPrimaryLicense = ASrv.FromPrimaryLicense;
                            ServerInfo.ActivationFlags = ASrv.Flags;

                            // A nonzero ServerCount takes precedence over WorkstationCount, so an
                            // activation counted as both is shown as a Server.
                            if (ASrv.ServerCount > 0)
                            {
                                ServerInfo.Type = "Server";
                            }
                            else if (ASrv.WorkstationCount > 0)
                            {
                                ServerInfo.Type = "Workstation";

                                // Clearing the builder discards any status text built above, but
                                // the counters already incremented for this row stay incremented.
                                if (((ProductId == MELRADEXBase.ProductIds.UseLicenseTextResource_SS9orNewer || ProductId == MELRADEXBase.ProductIds.SureSyncWindows) && (((uint)ASrv.Flags & (uint)MELRADEXBase.ActivationFlags.ServerGroupMember) == (uint)MELRADEXBase.ActivationFlags.ServerGroupMember)))
                                {
                                    statusBldr.Clear();
                                    statusBldr.Append("(uses server license)");
                                }
                            }
                            else
                                ServerInfo.Type = "Unknown Type";

                            // Only licensed activations from the primary license count as
                            // activated; temporary and trial ones do not.
                            ServerInfo.IsActivated = (ASrv.FromPrimaryLicense && ASrv.IsLicensed);
                            ServerInfo.Status = statusBldr.ToString();

                            if (ASrv.IsLicensed && (ASrv.Expiration != MELRADEXBase.DBDateZero) &&
                                g_cMELRADEXLicense.LicenseSummary(ProductId).TempActivationDays > 0)
                            {
                                // Days are shown for servers, and for workstations only when the
                                // product has no server licenses; an expiration ten days after
                                // today gives "10 Days", because {0:0} rounds TotalDays to a whole
                                // number.
                                if (ASrv.WorkstationCount == 0 || g_cMELRADEXLicense.LicenseSummary(ProductId).Servers == 0)
                                {
                                    if (ASrv.Expiration <= DateTime.Today)
                                    {
                                        ServerInfo.DaysRemaining = "Expired";
                                    }
                                    else
                                        ServerInfo.DaysRemaining = string.Format("{0:0} Days", (ASrv.Expiration - DateTime.Today).TotalDays);
                                }
                            }

                            // Any nonzero Limit1 qualifies here, whereas the status check above
                            // needs Limit1 above 0; with Limit1 1000 and Limit1Current 400, the
                            // value 600 is passed to MELRADEX_ByteCountToString.
                            if (ASrv.IsLicensed && ASrv.Limit1 != 0)
                            {
                                if (ASrv.Limit1Current >= ASrv.Limit1)
                                    ServerInfo.BytesRemaining = "Limit Exceeded";
                                else
                                    ServerInfo.BytesRemaining = MELRADEXBaseSource.cMELRADEX.MELRADEX_ByteCountToString(ASrv.Limit1 - ASrv.Limit1Current);
                            }

                            serverActivationList.Add(ServerInfo);
                        }

                    }
                }

                // The counts use the n0 format, so group separators appear: 1234 activations show
                // as "1,234 Licenses Activated" under an English culture.
                ActivationsMsg = string.Format("{0:n0} Licenses Activated, {1:n0} Activations Needed, {2:n0} Licenses Expired, {3:n0} Deactivations", activeCnt, needsActivationCnt, expiredCnt, deactivationCnt);
            }
            catch (Exception ex)
            {
                Globals.g_WPFThemes.DebugNotify(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(MELRADEXEnterId);
            }

            return serverActivationList;
        }

    }
}
