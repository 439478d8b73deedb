using System;
using System.Data.SqlClient;
using RenveRix;
using Xunit;
using static LandaRia.MELRADEXBase;
using static SPILicenseLib.SPILicense;

namespace RenveRix.Tests
{
    // The licence counts of the summary window (LicenseForm) and the activation rows (Globals) live in
    // WPF classes and run only on a loaded licence, which the licence library never grants. These tests
    // cover what runs without both: the per-database licence load and the activation rules of a row.
    public class LicenseLoadTests
    {
        [Fact]
        public void LoadWithoutLicenceRowsReportsNoLicensingInformation()
        {
            var db = new DatabaseData { DatabaseInstance = "srv", DatabaseName = "db" };
            string msg = db.LoadLicensesForDatabase();
            Assert.Contains("No licensing information is present", msg);
            Assert.Empty(db.cMELRADEXLicense.ProductsAllowingActivation);
        }

        [Fact]
        public void LoadNeedsTheTemporaryLicenceAsWell()
        {
            var db = new DatabaseData { PermLicense = new LicenseData { LicenseText = "<License/>" } };
            string msg = db.LoadLicensesForDatabase();
            Assert.Contains("No temporary licensing information is present", msg);
            Assert.Empty(db.cMELRADEXLicense.LicenseSummaries);
        }

        [Fact]
        public void PrimaryLicenceStaysRefused()
        {
            var db = new DatabaseData
            {
                PermLicense = new LicenseData { LicenseText = "<License/>" },
                TempLicense = new LicenseData { IsTemporary = true, LicenseText = "<SPITempLicense/>" }
            };
            string msg = db.LoadLicensesForDatabase();
            Assert.Contains("signature cannot be verified", msg);
            Assert.Empty(db.cMELRADEXLicense.ProductsAllowingActivation);
        }

        [Fact]
        public void ConnectionUsesSqlLoginOnlyWithAnAccount()
        {
            var sql = new SqlConnectionStringBuilder(new DatabaseData { DatabaseInstance = @"srv\inst", DatabaseName = "db", AccountName = "sa", DBPswd = "pw" }.ConnectionString);
            Assert.False(sql.IntegratedSecurity);
            Assert.Equal("sa", sql.UserID);
            Assert.Equal(@"srv\inst", sql.DataSource);
            var win = new SqlConnectionStringBuilder(new DatabaseData { DatabaseInstance = "srv", DatabaseName = "db" }.ConnectionString);
            Assert.True(win.IntegratedSecurity);
            Assert.Equal("db", win.InitialCatalog);
        }
    }

    public class ActivationRuleTests
    {
        private static ServerActivationItem Row(string type, Activations_Flags flags, bool primary = false, ProductIds product = ProductIds.Unknown)
        {
            return new ServerActivationItem { Type = type, ActivationFlags = flags, FromPrimaryLicense = primary, ProductId = product };
        }

        [Fact]
        public void ActivationAllowedOnlyForUnactivatedKnownNonDemoRows()
        {
            Assert.True(Row("Workstation", Activations_Flags.None).AllowActivate);
            var activated = Row("Workstation", Activations_Flags.None);
            activated.IsActivated = true;
            Assert.False(activated.AllowActivate);
            Assert.True(activated.AllowDeactivate);
            Assert.False(Row("Server", Activations_Flags.DemoOnly).AllowActivate);
            Assert.False(Row("Unknown Type", Activations_Flags.None).AllowActivate);
            Assert.True(Row("Unknown Type", Activations_Flags.None, primary: true).AllowActivate);
        }

        [Fact]
        public void CoreOnlyVersionControlWorkstationNeverActivates()
        {
            Assert.False(Row("Workstation", Activations_Flags.CoreProductOnly, product: ProductIds.SPIe2eVersionControl).AllowActivate);
            Assert.True(Row("Server", Activations_Flags.CoreProductOnly, product: ProductIds.SPIe2eVersionControl).AllowActivate);
            Assert.True(Row("Workstation", Activations_Flags.None, product: ProductIds.SPIe2eVersionControl).AllowActivate);
        }

        [Fact]
        public void DeactivatedRowIsNotUnactivated()
        {
            Assert.True(new ServerActivationItem { Status = "" }.IsUnactivated);
            Assert.False(new ServerActivationItem { Status = "Deactivated" }.IsUnactivated);
        }
    }
}
