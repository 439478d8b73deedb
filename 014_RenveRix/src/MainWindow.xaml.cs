/*
 * Builds the main window that loads configuration data from one or more SQL Server databases and
 * then compares their license packages. Opening a database runs ImportData, which reads the
 * product name and version, the Servers rows, the root paths and the license texts into a new
 * DatabaseData. That DatabaseData joins the global g_DatabaseList only if its product name and
 * version match every entry already loaded. Analyze then calls GetLicenses, which loads each
 * database's license package on a worker thread and picks the newest one into g_cMELRADEXLicense.
 * It compares every other database against that package and shows the collected messages in a
 * LicenseForm. While an import runs, the BusyTaskMessage and BusyProgressMessage properties drive
 * the busy indicator, and both can be set from any thread.
 */
using Microsoft.Win32;
using SPILicenseLib;
using LandaRia;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using static RenveRix.Globals;
using static LandaRia.MELRADEXBase;
using static ElvaVo.MFTEnums;

namespace RenveRix
{
    using static MELRADEXBaseSource;

    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        private const string ModuleName = "MainWindow";
        private string m_WelcomeMessage = "";
        private string m_ProgressMessage = "";
        private int m_RecCount = 0;
        private int m_MaxV8SourceDBVersionSupported = 84;
        private string _DatabaseDisplayList = "";
        private int m_SourceDBVersion = 0;
        private string _BusyTaskMessage = null;
        private string _BusyProgressMessage = "";
        /// <summary>
        /// Guard for SubscribeToEvents so the three button handlers are attached at most once, even
        /// if that method is called again.
        /// </summary>
        private bool EventsSubscribed = false;
        public MainWindow()
        {
            // The logger is configured and started before any MELRADEXEnter call, so the entry and
            // exit bracketing of this constructor already has an active log to write to.
            MELRADEXBase.ProductIds ProgProductId = ProductIds.SPI_PRODUCT_ID_RENVERIX;
            cMELRADEX = new MELRADEXBase("SureSync", ProgProductId, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), true);
            cMELRADEX.cMELRADEXLog.StartFileNameWithDate = false;
            cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.ProductTracePrefix + "LicSummary";
            cMELRADEX.cMELRADEXLog.LogStart(true, true, 1000);
            // In debug mode the log folder is changed and LogStart is called a second time with
            // the new folder and a different final argument.
            if (cMELRADEX.DebugMode)
            {
                cMELRADEX.cMELRADEXLog.LogFolder = @"c:\Traces";
                cMELRADEX.cMELRADEXLog.LogStart(true, true, 0);
            }
            int RoutineIdx = 0;
            try
            {
                // MELRADEXEnter returns an index that must be handed back to MELRADEXExit in the
                // finally block; it stays 0 if Enter itself throws.
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodInfo.GetCurrentMethod().Name);
                // The theme object is created before InitializeComponent and stored in a global,
                // because every handler in this window reports errors and alerts through
                // g_WPFThemes.
                g_WPFThemes = new GalbeTec.WPFTheme(cMELRADEX, System.Windows.Application.Current);
                InitializeComponent();
                // Publishes this instance globally only after InitializeComponent succeeds, so
                // g_MainWindow is never set to a half-built window.
                g_MainWindow = this;
            }
            catch (Exception e)
            {
                MELRADEX_AssertErrAttach(e);
                // A constructor failure is reported and then rethrown, so the window is never
                // returned to the caller in a broken state.
                throw;
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
            }
            // Runs outside the try block, after MELRADEXExit, so handler wiring happens only once
            // construction has fully succeeded.
            SubscribeToEvents();
        }

        /// <summary>
        /// Holds the multi-line summary with one line per imported database; the setter raises
        /// PropertyChanged only when the text actually changes.
        /// </summary>
        public string DatabaseDisplayList
        {
            get { return _DatabaseDisplayList; }
            set
            {
                if (value != _DatabaseDisplayList)
                {
                    _DatabaseDisplayList = value;
                    WindowPropertyChanged("DatabaseDisplayList");
                }
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged for the named property; it does nothing when no listener is
        /// attached.
        /// </summary>
        private void WindowPropertyChanged(String PropertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged.Invoke(this, new PropertyChangedEventArgs(PropertyName));
            }
        }
        /// <summary>
        /// Closes the window. Any exception is shown through DebugNotify rather than rethrown, so a
        /// click never crashes the application.
        /// </summary>
        private void cmdClose_Click(object sender, RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodInfo.GetCurrentMethod().Name);

                Close();
            }
            catch (Exception ex)
            {
                g_WPFThemes.DebugNotify(ex, this);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        /// <summary>
        /// Refuses to run until at least one database is in g_DatabaseList. It then awaits
        /// GetLicenses and shows the returned text in a LicenseForm owned by this window.
        /// </summary>
        private async void cmdAnalyze_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodInfo.GetCurrentMethod().Name);
                if (g_DatabaseList.Count == 0)
                {
                    g_WPFThemes.DisplayAlert("You must import data from a database before you can analyze. ");
                    return;
                }
                // GetLicenses catches its own exceptions and returns whatever messages it
                // collected before the failure, so the form may show partial text.
                string LicenseMessages = await GetLicenses();
                LicenseForm objLicenseForm = new LicenseForm { Owner = this };
                objLicenseForm.DisplayLicenses(LicenseMessages);
            }
            catch (Exception ex)
            {
                g_WPFThemes.DebugNotify(ex, this);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        /// <summary>
        /// Flow: the dialog collects server, database, account and password, and ImportData fills a
        /// fresh DatabaseData. The result is checked against the loaded databases, added to
        /// g_DatabaseList, and a summary line is appended to the display.
        /// </summary>
        private async void cmdOpenDatabase_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodInfo.GetCurrentMethod().Name);
                OpenDatabase objOpenDB = new OpenDatabase
                {
                    Owner = this,
                };
                // A false result from the dialog (for example, the user cancelled) ends the
                // handler without touching any state.
                if (!objOpenDB.OpenExistingDatabase())
                {
                    return;
                }
                DatabaseData NewDatabase = new DatabaseData
                {
                    DatabaseInstance = objOpenDB.txtServerName.Text,
                    DatabaseName = objOpenDB.txtDbName.Text,
                    AccountName = objOpenDB.txtAccount.Text,
                    DBPswd = objOpenDB.txtPassword.Password,
                };

                // ImportData returns false after showing its own alert or error, so nothing more
                // needs to be reported here.
                if (!(await ImportData(NewDatabase)))
                {
                    return;
                }
                // The check runs after the import, so a mismatched database is fully read and then
                // discarded. Each loaded entry is compared by the concatenated name and version
                // string, such as a name followed by " 8" against the same name followed by " 9".
                foreach (DatabaseData DatabaseData in g_DatabaseList)
                {
                    if ((DatabaseData.ProductName + DatabaseData.ProductVersion) != (NewDatabase.ProductName + NewDatabase.ProductVersion))
                    {
                        g_WPFThemes.DisplayAlert("You cannot mix product versions. " + String.Format("{0}{1} has already been loaded. ", DatabaseData.ProductName, DatabaseData.ProductVersion) +
                            String.Format("You are trying to add {0}{1}. ", NewDatabase.ProductName, NewDatabase.ProductVersion));
                        return;
                    }
                }
                // Reached only when every loaded database has the same name plus version, which
                // makes all of g_DatabaseList share a single product version.
                g_DatabaseList.Add(NewDatabase);
                // Inserts a newline only between entries, so the first database's line has no
                // leading blank line.
                if ((DatabaseDisplayList ?? String.Empty).Length > 0)
                {
                    DatabaseDisplayList += System.Environment.NewLine;
                }
                // For example, 1234 servers and 56 root paths produce "... imported 1,234
                // Computers, 56 Root Paths ". The n0 format adds group separators and drops
                // decimals.
                DatabaseDisplayList += String.Format("{0}{1}, {2} {3} imported {4:n0} Computers, {5:n0} Root Paths ",
                    NewDatabase.ProductName, NewDatabase.ProductVersion,
                    NewDatabase.DatabaseInstance, NewDatabase.DatabaseName, NewDatabase.ServerList.Count, NewDatabase.RootList.Count);
                // The label is also assigned directly, in addition to the PropertyChanged raised
                // by the DatabaseDisplayList setter.
                lblDisplayList.Text = DatabaseDisplayList;
                // Analyze becomes available once the first database loads successfully. Its
                // handler still checks that the list is not empty.
                cmdAnalyze.IsEnabled = true;
            }
            catch (Exception ex)
            {
                g_WPFThemes.DebugNotify(ex, this);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
            }
        }
        /// <summary>
        /// The window is busy exactly when this message is non-empty; null and "" both mean idle.
        /// It starts as null, so the first assignment of "" still counts as a change.
        /// </summary>
        public string BusyTaskMessage
        {
            get
            {
                return _BusyTaskMessage;
            }
            set
            {
                if (value != _BusyTaskMessage)
                {
                    // See if calling from the wrong thread.
                    if (!Dispatcher.CheckAccess())
                    {
                        // Do async invoke on the UI thread.
                        Dispatcher.BeginInvoke((Action)(() =>
                        {
                            BusyTaskMessage = value;
                            return;
                        }));
                        return;
                    }
                    _BusyTaskMessage = value;
                    bool ShouldIBeBusy = (_BusyTaskMessage ?? String.Empty).Length > 0;
                    // BusyIndicator is touched only when the busy state flips, so changing the
                    // text while already busy just raises PropertyChanged.
                    if (ShouldIBeBusy != BusyIndicator.IsBusy)
                    {
                        // Whenever the busy state flips in either direction, any progress text
                        // left over from the previous task is cleared.
                        BusyProgressMessage = "";		// Reset any progress message
                        if (!ShouldIBeBusy)
                        {
                            BusyProgressMessage = "";		// No progress message
                        }
                        BusyIndicator.IsBusy = ShouldIBeBusy;
                    }
                    WindowPropertyChanged("BusyTaskMessage");
                }
            }
        }
        /// <summary>
        /// Nothing happens unless the value changed and MELRADEXBaseSource reports that common
        /// initialization is done, so sets made before that point are dropped.
        /// </summary>
        public string BusyProgressMessage
        {
            get
            {
                return _BusyProgressMessage;
            }
            set
            {
                if (_BusyProgressMessage != value && MELRADEXBaseSource.IsMELRADEXCommonInitialized)
                {
                    if (cMELRADEX.cMELRADEXLog.LogIsActive)
                    {
                        // Only non-empty progress text is written to the log; clearing the message
                        // leaves no log entry.
                        if ((value ?? String.Empty).Length > 0)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg("BusyProgressMessage=" + value);
                        }
                    }
                    _BusyProgressMessage = value;
                    // On the UI thread both BusyProgressMessage and ElapsedMessage notifications
                    // are raised. From another thread only BusyProgressMessage is raised, queued
                    // through InvokeAsync.
                    if (Dispatcher.CheckAccess())
                    {
                        WindowPropertyChanged("BusyProgressMessage");
                        WindowPropertyChanged("ElapsedMessage");
                    }
                    else
                    {
                        Dispatcher.InvokeAsync(() =>
                        {
                            WindowPropertyChanged("BusyProgressMessage");
                            return;
                        });
                    }
                }
            }
        }
        /// <summary>
        /// Fills the given DatabaseData from its database in four passes: control values, servers,
        /// root paths and licenses, each on its own connection. It returns true only if every pass
        /// succeeds and the product is accepted. Exceptions are shown through DebugNotify and give
        /// false. The busy message is always cleared in the finally block, including on the early
        /// false returns.
        /// </summary>
        private async Task<bool> ImportData(DatabaseData DatabaseData)
        {
            bool RetValue = false;
            int RoutineIdx = 0;
            try
            {
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + nameof(ImportData));
                // Setting a non-empty task message switches the busy indicator on; the finally
                // block switches it off by setting "".
                BusyTaskMessage = "Importing data...";
                // If anything in this first read throws, the catch below repeats the whole read
                // against the SPI_Controls table with a synchronous reader. An exception in that
                // second read goes to the outer catch and makes the method return false.
                try
                {
                    using (SqlConnection Con = new SqlConnection(DatabaseData.ConnectionString))
                    {
                        Con.Open();
                        using (SqlCommand cmd = new SqlCommand("Select * from SPI_Control Where ItemName in ('ProductName', 'MftDBVersion', 'DBVersion') ", Con))
                        {
                            SqlDataReader dr = await cmd.ExecuteReaderAsync();
                            int ItemNameIdx = dr.GetOrdinal("ItemName");
                            int StringValueIdx = dr.GetOrdinal("StringValue");
                            // An optional column: GetOrdinal throws when the column is absent, the
                            // exception is swallowed, and the index stays -1 so rows never read
                            // that column.
                            int BigIntValueIdx = -1;
                            try
                            {
                                BigIntValueIdx = dr.GetOrdinal("BigIntValue");
                            }
                            catch (Exception) { }
                            int IntegerValueIdx = -1;
                            try
                            {
                                IntegerValueIdx = dr.GetOrdinal("IntegerValue");
                            }
                            catch (Exception) { }

                            // Rows arrive in no fixed order. A MftDBVersion row sets
                            // ProductVersion to "" and a DBVersion row sets it to " 8" or " 9", so
                            // when both rows exist, whichever is read last wins.
                            while (dr.Read())
                            {
                                String ItemName = dr.GetString(ItemNameIdx);
                                if (ItemName == "ProductName")
                                {
                                    DatabaseData.ProductName = dr.GetString(StringValueIdx);
                                }
                                else if (ItemName == "MftDBVersion")
                                {
                                    if (BigIntValueIdx >= 0)
                                    {
                                        // Convert.ToInt32 throws OverflowException for a
                                        // BigIntValue outside the Int32 range. Here that sends
                                        // control to the fallback read.
                                        DatabaseData.DBVersion = Convert.ToInt32(dr.GetInt64(BigIntValueIdx));
                                    }
                                    DatabaseData.ProductVersion = "";
                                }
                                else if (ItemName == "DBVersion")
                                {
                                    if (IntegerValueIdx >= 0)
                                    {
                                        DatabaseData.DBVersion = dr.GetInt32(IntegerValueIdx);
                                    }
                                    // The version label comes from the numeric version: 84 gives "
                                    // 8" and 90 or more gives " 9". The leading space keeps the
                                    // name and version readable when they are concatenated.
                                    if (DatabaseData.DBVersion < 90)
                                    {
                                        DatabaseData.ProductVersion = " 8";
                                    }
                                    else
                                    {
                                        DatabaseData.ProductVersion = " 9";
                                    }

                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    using (SqlConnection Con = new SqlConnection(DatabaseData.ConnectionString))
                    {
                        Con.Open();
                        using (SqlCommand cmd = new SqlCommand("Select * from SPI_Controls Where ItemName in ('ProductName', 'MftDBVersion', 'DBVersion') ", Con))
                        {
                            // This fallback uses a synchronous ExecuteReader, while every other
                            // query in this method is awaited.
                            SqlDataReader dr = cmd.ExecuteReader();
                            int ItemNameIdx = dr.GetOrdinal("ItemName");
                            int StringValueIdx = dr.GetOrdinal("StringValue");
                            int BigIntValueIdx = -1;
                            try
                            {
                                BigIntValueIdx = dr.GetOrdinal("BigIntValue");
                            }
                            catch (Exception) { }
                            int IntegerValueIdx = -1;
                            try
                            {
                                IntegerValueIdx = dr.GetOrdinal("IntegerValue");
                            }
                            catch (Exception) { }

                            while (dr.Read())
                            {
                                String ItemName = dr.GetString(ItemNameIdx);
                                if (ItemName == "ProductName")
                                {
                                    DatabaseData.ProductName = dr.GetString(StringValueIdx);
                                }
                                else if (ItemName == "MftDBVersion")
                                {
                                    if (BigIntValueIdx >= 0)
                                    {
                                        DatabaseData.DBVersion = Convert.ToInt32(dr.GetInt64(BigIntValueIdx));
                                    }
                                    DatabaseData.ProductVersion = "";
                                }
                                else if (ItemName == "DBVersion")
                                {
                                    // Unlike the first read, a DBVersion row here first takes
                                    // BigIntValue when it is not NULL. IntegerValue, if that
                                    // column exists, then overwrites it.
                                    if (BigIntValueIdx >= 0 && !dr.IsDBNull(BigIntValueIdx))
                                    {
                                        DatabaseData.DBVersion = Convert.ToInt32(dr.GetInt64(BigIntValueIdx));
                                    }
                                    if (IntegerValueIdx >= 0)
                                    {
                                        DatabaseData.DBVersion = dr.GetInt32(IntegerValueIdx);
                                    }
                                    if (DatabaseData.DBVersion < 90)
                                    {
                                        DatabaseData.ProductVersion = " 8";
                                    }
                                    else
                                    {
                                        DatabaseData.ProductVersion = " 9";
                                    }

                                }
                            }
                        }
                    }
                }
                // Product gate: for the first accepted name only the version labels " 8" and " 9"
                // pass, the second accepted name passes with any version, and any other name shows
                // an alert and returns false.
                if (DatabaseData.ProductName == "SureSync")
                {
                    if (DatabaseData.ProductVersion == " 8" || DatabaseData.ProductVersion == " 9")
                    {
                        // ok
                    }
                    else
                    {
                        g_WPFThemes.DisplayAlert("This program only supports SureSync 8, 9, and SureSync MFT. ");
                        return false;
                    }
                }
                else if (DatabaseData.ProductName == "SureSync MFT")
                {
                    // ok
                }
                else
                {
                    g_WPFThemes.DisplayAlert("This program only supports SureSync 8, 9, and SureSync MFT. ");
                    return false;
                }
                // Each non-empty progress message is logged and shown under the busy indicator
                // while that pass runs.
                BusyProgressMessage = "Importing Servers...";
                using (SqlConnection Con = new SqlConnection(DatabaseData.ConnectionString))
                {
                    Con.Open();
                    // All Servers rows are read with no filter. Each row becomes one
                    // ServerReference appended to ServerList, whose count appears later in the
                    // display line.
                    using (SqlCommand cmd = new SqlCommand("Select ServerName, ServerId, ProductUse, LicensedUse, Flags, VersionMajor, VersionMinor from Servers ", Con))
                    {
                        SqlDataReader dr = await cmd.ExecuteReaderAsync();
                        int ServerIdIdx = dr.GetOrdinal("ServerId");
                        int ServerNameIdx = dr.GetOrdinal("ServerName");
                        int LicensedUseIdx = dr.GetOrdinal("LicensedUse");
                        int ProductUseIdx = dr.GetOrdinal("ProductUse");
                        int FlagsIdx = dr.GetOrdinal("Flags");
                        int VersionMajorIdx = dr.GetOrdinal("VersionMajor");
                        int VersionMinorIdx = dr.GetOrdinal("VersionMinor");

                        while (dr.Read())
                        {
                            ServerReference ServerReference = new ServerReference();
                            ServerReference.ServerName = dr.GetString(ServerNameIdx);
                            ServerReference.ServerId = dr.GetInt32(ServerIdIdx);
                            // The integer columns are cast straight to ProductFlags with no range
                            // check, so unknown bits are carried along unchanged.
                            ServerReference.ProductUse = (ProductFlags)dr.GetInt32(ProductUseIdx);
                            ServerReference.LicensedUse = (ProductFlags)dr.GetInt32(LicensedUseIdx);
                            Int32 Flags = dr.GetInt32(FlagsIdx);
                            // A row counts as a server when the Workstation bit (0x2) is clear.
                            // For example, Flags 0x800001 has bit 0x2 clear, so IsServer is true,
                            // and bit 0x800000 set, so RequiresActivation is true as well.
                            if ((Flags & (Int32)ServersFlags_Before71.Workstation) == 0)
                            {
                                ServerReference.IsServer = true;
                            }
                            if ((Flags & (Int32)ServersFlags_Before71.RequiresActivation) != 0)
                            {
                                ServerReference.RequiresActivation = true;
                            }
                            Int32 VersionMajor = dr.GetInt32(VersionMajorIdx);
                            Int32 VersionMinor = dr.GetInt32(VersionMinorIdx);
                            // A major version of 0 leaves OSVersion empty. Otherwise major 6 and
                            // minor 3 become "6.3".
                            if (VersionMajor == 0)
                            {
                                ServerReference.OSVersion = "";
                            }
                            else
                            {
                                ServerReference.OSVersion = String.Format("{0}.{1}", VersionMajor, VersionMinor);
                            }
                            DatabaseData.ServerList.Add(ServerReference);
                        }
                    }
                }
                BusyProgressMessage = "Importing Root Paths...";
                using (SqlConnection Con = new SqlConnection(DatabaseData.ConnectionString))
                {
                    Con.Open();
                    // The root-path query depends on product and version, but every variant
                    // returns the same six column names, so the reading loop below serves all
                    // three.
                    String strCmdText = "";
                    if (DatabaseData.ProductName == "SureSync MFT")
                    {
                        // Here a root path is the volume path joined with the relative path, and
                        // the job name comes from RuleSets.
                        strCmdText = "select JobName=j.RuleSetName, v.ServerId, v.AgentId, RootPath=v.VolumePath + rp.Path, s.ServerName, AgentName=a.ServerName " +
                            "from RootPaths as rp " +
                            "inner join Volumes as v on v.VolumeId = rp.VolumeId " +
                            "inner join Servers as s on s.ServerId = v.ServerId " +
                            "inner join Servers as a on a.ServerId = v.AgentId " +
                            "inner join RuleSets as j on j.RuleSetId = rp.RuleSetId " +
                            "where rp.RootPathId<>'00000000-0000-0000-0000-000000000000' " +
                            "";
                    }
                    else
                    {
                        if (DatabaseData.ProductVersion == " 9")
                        {
                            // The " 9" layout takes the path from rp.Path and job names from
                            // RelationJobs. The other layout uses rp.RootPath and RelationRoots.
                            strCmdText = "select JobName=j.RelationName, rp.ServerId, rp.AgentId, RootPath=rp.Path, s.ServerName, AgentName=a.ServerName " +
                                "from RootPaths as rp " +
                                "inner join Servers as s on s.ServerId = rp.ServerId " +
                                "inner join Servers as a on a.ServerId = rp.AgentId " +
                                "inner join RelationJobs as j on j.RelationId = rp.RelationId " +
                                "";
                        }
                        else
                        {
                            strCmdText = "select JobName=j.RelationName, rp.ServerId, rp.AgentId, rp.RootPath, s.ServerName, AgentName=a.ServerName " +
                                "from RootPaths as rp " +
                                "inner join Servers as s on s.ServerId = rp.ServerId " +
                                "inner join Servers as a on a.ServerId = rp.AgentId " +
                                "inner join RelationRoots as j on j.RelationId = rp.RelationId " +
                                "";
                        }
                    }

                    using (SqlCommand cmd = new SqlCommand(strCmdText, Con))
                    {
                        // All joins are inner joins, so a root path whose server, agent or job row
                        // is missing is left out of RootList.
                        SqlDataReader dr = await cmd.ExecuteReaderAsync();
                        // 0 = JobName, 1= ServerId, 2=AgentId, 3=RootPath, 4=ServerName 5=AgentName 
                        int JobNameIdx = dr.GetOrdinal("JobName");
                        int ServerIdIdx = dr.GetOrdinal("ServerId");
                        int AgentIdIdx = dr.GetOrdinal("AgentId");
                        int RootPathIdx = dr.GetOrdinal("RootPath");
                        int ServerNameIdx = dr.GetOrdinal("ServerName");
                        int AgentNameIdx = dr.GetOrdinal("AgentName");

                        while (dr.Read())
                        {
                            RootReference RootReference = new RootReference();
                            // GetString and GetInt32 throw on a NULL column, which aborts the
                            // import and makes the method return false.
                            RootReference.RootPath = dr.GetString(RootPathIdx);
                            RootReference.ServerId = dr.GetInt32(ServerIdIdx);
                            RootReference.AgentId = dr.GetInt32(AgentIdIdx);
                            RootReference.JobName = dr.GetString(JobNameIdx);
                            RootReference.ServerName = dr.GetString(ServerNameIdx);
                            RootReference.AgentName = dr.GetString(AgentNameIdx);
                            DatabaseData.RootList.Add(RootReference);
                        }
                    }
                }

                BusyProgressMessage = "Importing Licenses...";
                using (SqlConnection Con = new SqlConnection(DatabaseData.ConnectionString))
                {
                    Con.Open();
                    // The source of the license text depends on the product: control items
                    // PermLicense and TempLicense for the second accepted name, or the Licenses
                    // table keyed by Serial values PL and TL otherwise.
                    if (DatabaseData.ProductName == "SureSync MFT")
                    {
                        using (SqlCommand cmd = new SqlCommand("select ItemName, LicenseText=StringValue from SPI_Control where ItemName in ('PermLicense', 'TempLicense') ", Con))
                        {
                            SqlDataReader dr = await cmd.ExecuteReaderAsync();

                            int LicTypeIdx = dr.GetOrdinal("ItemName");
                            int LicenseTextIdx = dr.GetOrdinal("LicenseText");

                            while (dr.Read())
                            {
                                string LicType = dr.GetString(LicTypeIdx);
                                if (LicType == "PermLicense")
                                {
                                    // A permanent or temporary license is stored as LicenseData
                                    // with IsTemporary set to match. A repeated row of the same
                                    // type replaces the earlier one.
                                    DatabaseData.PermLicense = new LicenseData { IsTemporary = false, LicenseText = dr.GetString(LicenseTextIdx) };
                                }
                                else if (LicType == "TempLicense")
                                {
                                    DatabaseData.TempLicense = new LicenseData { IsTemporary = true, LicenseText = dr.GetString(LicenseTextIdx) };
                                }
                            }
                        }
                    }
                    else
                    {
                        using (SqlCommand cmd = new SqlCommand("select LicType=Serial, LicenseText=License from Licenses where Serial in ('PL', 'TL') ", Con))
                        {
                            SqlDataReader dr = await cmd.ExecuteReaderAsync();
                            int LicTypeIdx = dr.GetOrdinal("LicType");
                            int LicenseTextIdx = dr.GetOrdinal("LicenseText");

                            while (dr.Read())
                            {
                                string LicType = dr.GetString(LicTypeIdx);
                                if (LicType == "PL")
                                {
                                    DatabaseData.PermLicense = new LicenseData { IsTemporary = false, LicenseText = dr.GetString(LicenseTextIdx) };
                                }
                                else if (LicType == "TL")
                                {
                                    DatabaseData.TempLicense = new LicenseData { IsTemporary = true, LicenseText = dr.GetString(LicenseTextIdx) };
                                }
                            }
                        }
                    }
                }
                // Reached only when all four passes finish without throwing; every failure path
                // leaves RetValue false.
                RetValue = true;
            }
            catch (Exception e)
            {
                g_WPFThemes.DebugNotify(e, this);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
                BusyTaskMessage = "";
            }
            return RetValue;
        }
        /// <summary>
        /// Builds one text block of license messages for all loaded databases. It also chooses the
        /// newest license package into g_cMELRADEXLicense and reports where the other databases
        /// differ from it. It is called only from Analyze, after at least one import.
        /// </summary>
        public async Task<string>GetLicenses()
        {
            int RoutineIdx = 0;
            string LicMsgs = "";
            try
            {
                RoutineIdx = cMELRADEX.MELRADEXEnter(ModuleName + "." + nameof(GetLicenses));
                foreach (DatabaseData DBItem in g_DatabaseList)
                {
                    String NewLicMsgs = "";
                    // LoadLicensesForDatabase runs on the thread pool so the UI stays responsive.
                    // The databases are still processed one after another, because each call is
                    // awaited before the next begins.
                    await Task.Run(() =>
                        {
                            NewLicMsgs = DBItem.LoadLicensesForDatabase();
                        });
                    // Non-empty messages from the load are written to the log with the database
                    // name and then appended, each block separated by a newline.
                    if ((NewLicMsgs ?? String.Empty).Length > 0)
                    {
                        if (cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("License messages for {0}: ", DBItem.DatabaseName) + System.Environment.NewLine + NewLicMsgs);
                        }
                        if ((LicMsgs ?? String.Empty).Length > 0)
                        {
                            LicMsgs += System.Environment.NewLine;
                        }
                        LicMsgs += NewLicMsgs;
                    }
                    // The first global package is whatever g_cMELRADEXLicense already holds, or
                    // null. Only a strictly later PackageCreateDate replaces it, so on a tie the
                    // package seen first stays.
                    if (g_cMELRADEXLicense == null || DBItem.cMELRADEXLicense.PackageCreateDate > g_cMELRADEXLicense.PackageCreateDate)
                    {
                        g_cMELRADEXLicense = DBItem.cMELRADEXLicense;
                    }
                    if ((LicMsgs ?? String.Empty).Length > 0)
                    {
                        LicMsgs += System.Environment.NewLine;
                    }
                    // Every database adds a line with its instance, name, package date in
                    // yyyy-MM-dd form and licensed group, whether or not it produced load
                    // messages.
                    LicMsgs += String.Format("{0} {1} Licenses from {2:yyyy-MM-dd}, Group={3}",
                        DBItem.DatabaseInstance, DBItem.DatabaseName, DBItem.cMELRADEXLicense.PackageCreateDate, DBItem.cMELRADEXLicense.LicensedGroupName);
                }
                // make sure all the databases have the same licenses
                foreach (var DBItem in g_DatabaseList)
                {
                    // Reference comparison: the database whose package became g_cMELRADEXLicense is
                    // skipped, and every other one is compared with it product by product. Only
                    // products present in the newest package are checked, so a product licensed
                    // only in an older database raises no message.
                    if (DBItem.cMELRADEXLicense != g_cMELRADEXLicense)
                    {
                        // Products are matched by dictionary key. A key missing from this database
                        // is reported. Otherwise servers, then workstations, then activation
                        // counts are compared, and because of the else-if chain only the first
                        // difference per product is reported.
                        foreach (var LicItem in g_cMELRADEXLicense.LicenseSummaries)
                        {
                            SPILicense.SPI_LicenseSummary RenveRix = null;
                            if (!DBItem.cMELRADEXLicense.LicenseSummaries.TryGetValue(LicItem.Key, out RenveRix))
                            {
                                LicMsgs += System.Environment.NewLine + String.Format("{0} {1} is missing licenses for {2}",
                                    DBItem.DatabaseInstance, DBItem.DatabaseName, cMELRADEX.MELRADEX_ProductNameAndVersionFromId(LicItem.Key));
                            }
                            else
                            {
                                // Null ActiveMachines collections are replaced with empty
                                // dictionaries on both summaries, so the count comparison below
                                // treats "no list" as zero activations. This replacement changes
                                // the summaries in place.
                                if (RenveRix.ActiveMachines == null)
                                {
                                    RenveRix.ActiveMachines = new Dictionary<string, SPILicense.SPI_ActiveMachine>();
                                }
                                if (LicItem.Value.ActiveMachines == null)
                                {
                                    LicItem.Value.ActiveMachines = new Dictionary<string, SPILicense.SPI_ActiveMachine>();
                                }

                                // Example: 5 licensed servers here against 6 in the newest package
                                // adds one line naming this database and the product, and neither
                                // workstations nor activations are compared for that product.
                                if (RenveRix.Servers != LicItem.Value.Servers)
                                {
                                    LicMsgs += System.Environment.NewLine + String.Format("{0} {1} licensed servers={2:n0} for {3} does not match latest server count={4:n0}",
                                        DBItem.DatabaseInstance, DBItem.DatabaseName, RenveRix.Servers, cMELRADEX.MELRADEX_ProductNameAndVersionFromId(LicItem.Key), LicItem.Value.Servers);
                                }
                                else if (RenveRix.Workstations != LicItem.Value.Workstations)
                                {
                                    LicMsgs += System.Environment.NewLine + String.Format("{0} {1} licensed workstations={2:n0} for {3} does not match latest workstations count={4:n0}",
                                        DBItem.DatabaseInstance, DBItem.DatabaseName, RenveRix.Workstations, cMELRADEX.MELRADEX_ProductNameAndVersionFromId(LicItem.Key), LicItem.Value.Workstations);
                                }
                                else if (RenveRix.ActiveMachines.Count != LicItem.Value.ActiveMachines.Count)
                                {
                                    LicMsgs += System.Environment.NewLine + String.Format("{0} {1} has {2:n0} activations for {3} does not match latest activation count of {4:n0}",
                                        DBItem.DatabaseInstance, DBItem.DatabaseName, RenveRix.ActiveMachines.Count, cMELRADEX.MELRADEX_ProductNameAndVersionFromId(LicItem.Key), LicItem.Value.ActiveMachines.Count);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure part way through is shown through DebugNotify, and the messages
                // gathered so far are still returned.
                g_WPFThemes.DebugNotify(ex, this);
            }
            finally
            {
                cMELRADEX.MELRADEXExit(RoutineIdx);
            }
            return LicMsgs;
        }

        /// <summary>
        /// Attaches the Click handlers for the three buttons in code. The EventsSubscribed flag
        /// makes repeated calls do nothing.
        /// </summary>
        private void SubscribeToEvents()
        {
            if (EventsSubscribed)
            {
                return;
            }
            EventsSubscribed = true;
            cmdClose.Click += cmdClose_Click;
            cmdAnalyze.Click += cmdAnalyze_Click;
            cmdOpenDatabase.Click += cmdOpenDatabase_Click;
        }

        /// <summary>
        /// Bit masks for the Flags column of the Servers table. Only Workstation and
        /// RequiresActivation are tested in this window.
        /// </summary>
        [Flags]
        private enum ServersFlags_Before71 : int
        {
            ValidStdLic = 0x1,
            /// <summary>
            /// A clear bit means the row is treated as a server; see the IsServer test in
            /// ImportData.
            /// </summary>
            Workstation = 0x2,				// Both Workstation and treat as Server can be cleared for a server that had a TEMP workstation license. (The abort wasn't stopping files already queued for transfer).
            ValidBlockLevel = 0x4,				// Valid Block Level Copy License (Admin)
            AgentRunning = 0x8,				// Agent is running
            ValidMProLic = 0x10,			// Valid Large File Acceleration License (MPro)
            DFS_Root = 0x20,				// Stand-alone DFS Root
            FTP = 0x40,
            ValidAgentLic = 0x80,			// Valid Agent License
            ValidArchiveLic = 0x100,		// Valid Archiving License
            LockingDriverInstalled = 0x200,      // SSD Locking Driver Installed
            ValidSQLProtect = 0x400,		// SPI-S Workgroup License
            ValidSQLProtectPro = 0x800,			// SPI-S Pro License
            ArchiveSource = 0x4000,		// Archiving Source Computer
            ValidLocking = 0x80000,		// Locking capability ok
            UsesBlockLevel = 0x100000,     // We detected a Copy Network Job with the BLOCK LEVEL option on
            UsesLocking = 0x200000,     // We detected a Copy or Sync Job with the Bulk Locking option on
            UsesAgent = 0x400000,		// AgentPath is Non Zero and isn't localhost
            /// <summary>
            /// When set, ImportData marks the ServerReference as RequiresActivation.
            /// </summary>
            RequiresActivation = 0x800000,     // This server (or someone else) is using an online activation method, so the online activation count is > 0 or  online activation isn't allowed as per the license, and there are jobs running on this server - therefore we need to activate and bump the online activation count.
            UsesSQLProtect = 0x01000000,      // Some SPI-S Job(s) use this server (SPI-S encryption)
            /// <summary>
            /// Combined mask: ValidStdLic, ValidBlockLevel, ValidMProLic, ValidAgentLic,
            /// ValidArchiveLic, ValidSQLProtect, ValidSQLProtectPro and ValidLocking add up to
            /// 0x80D95.
            /// </summary>
            ValidAllLicenses = 0x80D95,
        };
    }
}
