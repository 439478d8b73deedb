/*
 * Holds one database's connection settings, its server and root references and its permanent and
 * temporary license texts, and turns those texts into a license object. Each instance takes the
 * next number from a process-wide counter when it is constructed. The connection string is built
 * from the instance, database and account properties on first read and then cached.
 * LoadLicensesForDatabase needs PermLicense and TempLicense set beforehand. It builds a fresh
 * license object from them, computes usage from activations for products that do not use the
 * servers table, and returns any error as text.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using LandaRia;
using SPILicenseLib;

namespace RenveRix
{
    public class DatabaseData
    {
        /// <summary>
        /// Counts every DatabaseData constructed in the process; the constructor increments it
        /// before copying it, so numbers start at 1.
        /// </summary>
        private static int s_DatabaseNumber;
        public int DatabaseNumber { get; }
        /// <summary>
        /// Prefix for the trace entry name, giving "DatabaseData.GetLicenses" in
        /// LoadLicensesForDatabase.
        /// </summary>
        private string ModuleName = "DatabaseData";

        public int DBVersion { get; set; }
        public string DatabaseName {  get; set; }
        public string DatabaseInstance { get; set; }
        public string AccountName { get; set; }
        public string DBPswd { get; set; }

        public string ProductName { get; set; } = "";
        public string ProductVersion { get; set; } = "";


        public List<ServerReference> ServerList { get; } = new List<ServerReference>();

        public List<RootReference> RootList { get; } = new List<RootReference>();


        /// <summary>
        /// Cache filled on the first ConnectionString read; once it is set, later changes to
        /// DatabaseInstance, DatabaseName, AccountName or DBPswd no longer affect the returned
        /// string.
        /// </summary>
        private string _ConnectionString;
        public string ConnectionString
        {
            get
            {
                if (_ConnectionString == null)
                {
                    SqlConnectionStringBuilder csb = new SqlConnectionStringBuilder();
                    csb.DataSource = DatabaseInstance;
                    csb.InitialCatalog = DatabaseName;
                    // A null or empty AccountName selects integrated security instead of a SQL
                    // login; for example AccountName "" yields Integrated Security=True and no
                    // user or password keys.
                    if ((AccountName ?? string.Empty).Length > 0)
                    {
                        csb.UserID = AccountName;
                        csb.Password = DBPswd;
                    }
                    else
                        csb.IntegratedSecurity = true;

                    _ConnectionString = csb.ConnectionString;
                }
                return _ConnectionString;
            }
        }

        public DatabaseData()
        {
            // Numbers follow construction order, so the third DatabaseData created gets
            // DatabaseNumber 3.
            s_DatabaseNumber++;
            DatabaseNumber = s_DatabaseNumber;
        }

        public LicenseData PermLicense { get; set; }

        public LicenseData TempLicense { get; set; }

        public SPILicense cMELRADEXLicense { get; set; }

        /// <summary>
        /// Parses both licenses into a new MELRADEXLicense and returns error text, empty on
        /// success; errors are logged, not thrown.
        /// </summary>
        public string LoadLicensesForDatabase()
        {
            int MELRADEXEnterId = 0;
            string Msg = "";
            try
            {
                // The returned id is passed to MELRADEXExit in the finally block; if the enter
                // call itself throws, the id stays 0.
                MELRADEXEnterId = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".GetLicenses", MELRADEXBase.EnterExitTraceLevels.Diagnostics);

                // Every call replaces any earlier license object, so results never carry over from
                // a previous load; it is created before the null checks, so it exists even when
                // they throw.
                cMELRADEXLicense = new SPILicense(MELRADEXBaseSource.cMELRADEX);
                if (PermLicense == null)
                    throw new ApplicationException("No licensing information is present. ");

                if (TempLicense == null)
                    throw new ApplicationException("No temporary licensing information is present. ");

                // The permanent text is loaded before the temporary text, with the second argument
                // false and then true.
                cMELRADEXLicense.LoadLicenseString(PermLicense.LicenseText, false);
                cMELRADEXLicense.LoadLicenseString(TempLicense.LicenseText, true);
                if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
                    MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("--> LicensedOrgId={0}, LicensedOrgName={1}", cMELRADEXLicense.LicensedOrgId, cMELRADEXLicense.LicensedOrgName), true, true);
                List<MELRADEXBase.ProductIds> Products = cMELRADEXLicense.ProductsAllowingActivation;

                if (Products.Contains(MELRADEXBase.ProductIds.UseLicenseTextResource_SS9orNewer) == true)
                {
                    var SS9Single = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.UseLicenseTextResource_SS8AlwaysRunning);
                    SS9Single.Servers = SS9Single.Servers;
                    var SS9Server = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS9Server); 
                    SS9Server.Servers = SS9Server.Servers;
                    var SS9SGWorkstation = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS8SGWorkstation);
                    SS9SGWorkstation.Servers = SS9SGWorkstation.Servers;
                    var SS9SGServer = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS9Workstation);
                    SS9SGServer.Servers = SS9SGServer.Servers;
                    var MFT = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.Onsite);
                    MFT.Servers = MFT.Servers;
                }
                else 
                if (Products.Contains(MELRADEXBase.ProductIds.SureSyncWindows) == true)
                {
                    var SS9Single = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS9SingleWorkstation);
                    SS9Single.Servers = SS9Single.Servers;
                    var SS9SGS = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS9SGServer);
                    SS9SGS.Servers = SS9SGS.Servers;
                    var SS9SGW = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.SS9SGWorkstation);
                    SS9SGW.Servers = SS9SGW.Servers;
                    var ONSS9SGS = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.OnsiteServerGroupWorkstation);
                    ONSS9SGS.Servers = ONSS9SGS.Servers;
                }
                else if (Products.Contains(MELRADEXBase.ProductIds.OnsiteServer) == true || Products.Contains(MELRADEXBase.ProductIds.OnsiteWindows) == true)
                {
                    var Mac = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.OnsiteMac);
                    Mac.Servers = Mac.Servers;
                    var Win = cMELRADEXLicense.LicenseSummary(MELRADEXBase.ProductIds.OnsiteWindows);
                    Win.Servers = Win.Servers;
                }

                // Usage is computed from activations only for summaries whose product makes
                // UsesServersTable return false, that is SS9Workstation and
                // OnsiteServerGroupWorkstation.
                foreach (MELRADEXBase.ProductIds Product in cMELRADEXLicense.LicenseSummaries.Keys)
                {
                    if (!UsesServersTable(Product))
                    {
                        cMELRADEXLicense.ComputeUsageFromActivations(Product);
                    }
                }

            }
            catch (Exception ex)
            {
                MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
                // Each message is prefixed with a line break, so a failure yields text starting
                // with "\r\n".
                Msg += "\r\n" + LandaRia.MELRADEXException.MELRADEX_ExceptionMessage(ex);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(MELRADEXEnterId);
            }
            return Msg;
        }

        /// <summary>
        /// Returns false only for SS9Workstation and OnsiteServerGroupWorkstation; any other
        /// product id counts as using the servers table.
        /// </summary>
        private bool UsesServersTable(MELRADEXBase.ProductIds ProductId)
        {
            switch (ProductId)
            {
                case MELRADEXBase.ProductIds.SS9Workstation:
                case MELRADEXBase.ProductIds.OnsiteServerGroupWorkstation:
                    return false;
                default:
                    return true;
            }
        }

    }
}
