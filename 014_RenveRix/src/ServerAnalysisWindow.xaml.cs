/*
 * Fills a grid of server activation items and lets the user mark rows for activation or export the
 * grid to an Excel XML file. DisplayMachines builds a database legend from Globals.g_DatabaseList,
 * loads items through Globals.LoadServerActivations, sorts them into ServersList and only then
 * shows the window. The Select All and Clear All handlers change RequestActivation only on rows
 * whose AllowActivate is set. The export handler briefly swaps which grid columns are visible and
 * puts them back in its finally block. Every handler reports exceptions through DebugNotify, and
 * all but the row-marking ones pair MELRADEXEnter with MELRADEXExit.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Text;
using System.Windows;
using LandaRia;
using ElvaVo;
using System.Windows.Threading;
using GalbeTec;

namespace RenveRix
{
    /// <summary>
    /// Interaction logic for ServerAnalysisWindow.xaml
    /// </summary>
    public partial class ServerAnalysisWindow : Window
    {
        /// <summary>
        /// Prefix for the names passed to MELRADEXEnter, so log entries read
        /// "ServerAnalysisWindow.&lt;method&gt;".
        /// </summary>
        private const string ModuleName = "ServerAnalysisWindow";
        /// <summary>
        /// SubscribeToEvents sets this so each handler is attached at most once; a second attach
        /// would run each handler twice per event.
        /// </summary>
        private bool EventsSubscribed;

        /// <summary>
        /// Holds one "number - instance name" line per database, separated by newlines. It raises
        /// no change notification, which is why DisplayMachines resets DataContext after setting
        /// it.
        /// </summary>
        public string DatabaseLegend { get; set; }

        /// <summary>
        /// DisplayMachines clears and refills this same instance rather than replacing it, so
        /// bindings stay attached and receive the collection's change notifications.
        /// </summary>
        public ObservableCollection<ServerActivationItem> ServersList { get; set; } = new ObservableCollection<ServerActivationItem>();

        public ServerAnalysisWindow()
        {
            InitializeComponent();
            // Must follow InitializeComponent, because btnExportExcel, ServerGrid and btnClose are
            // null until then and attaching to them would throw.
            SubscribeToEvents();
        }


        /// <summary>
        /// Populates the grid and then shows the window. If any step throws, DebugNotify reports
        /// it, Show is never reached and the window stays hidden.
        /// </summary>
        public void DisplayMachines()
        {
            // Stays 0 if MELRADEXEnter throws, so the finally block still has a key to pass to
            // MELRADEXExit.
            int LogKey = 0;

            try
            {
                LogKey = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".DisplayMachines");
                DataContext = this;

                StringBuilder DatabaseInfo = new StringBuilder(4096);

                foreach (DatabaseData dbData in Globals.g_DatabaseList)
                {
                    // The separator goes only between entries, so two databases give "1 - A X" and
                    // "2 - B Y" on two lines, with no leading or trailing newline.
                    if (DatabaseInfo.Length > 0)
                    {
                        DatabaseInfo.Append(Environment.NewLine);
                    }
                    DatabaseInfo.AppendFormat("{0} - {1} {2}", dbData.DatabaseNumber, dbData.DatabaseInstance, dbData.DatabaseName);
                }
                DatabaseLegend = DatabaseInfo.ToString();
                // Rebinds so the tooltip reads the new legend.
                DataContext = null;
                DataContext = this;

                string exceptionsList = "";
                // LoadServerActivations fills exceptionsList through the ref parameter, and the
                // text is shown as it is in txtActivateInfo.
                List<ServerActivationItem> storeItems = Globals.LoadServerActivations(ref exceptionsList);
                txtActivateInfo.Text = exceptionsList;

                // Rows are ordered by computer name, then product short name within one computer,
                // then database number.
                List<ServerActivationItem> activationExceptions = storeItems.OrderBy(s => s.ComputerName).ThenBy(s => s.ProductShortName).ThenBy(s => s.DatabaseNumber).ToList();

                // Clearing first means a repeated call replaces the rows instead of adding a
                // second copy.
                ServersList.Clear();

                foreach (ServerActivationItem act in activationExceptions)
                {
                    ServersList.Add(act);
                }

                Show();
            }
            catch (Exception except)
            {
                Globals.g_WPFThemes.DebugNotify(except, this);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogKey);
            }
        }


        /// <summary>
        /// Request activation for all rows that allow it.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SelectAll_Click(object sender, RoutedEventArgs e)
        {
            MarkAllRows(true);
        }


        /// <summary>
        /// Clear the activation request for all rows that allow activation.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ClearAll_Click(object sender, RoutedEventArgs e)
        {
            MarkAllRows(false);
        }

        /// <summary>
        /// Set the activation request of every row that allows activation.
        /// </summary>
        /// <param name="activate"></param>
        private void MarkAllRows(bool activate)
        {
            try
            {
                // Walks the rows the grid itself holds in Items rather than ServersList.
                foreach (ServerActivationItem item in ServerGrid.Items)
                {
                    // Rows that do not allow activation keep their current RequestActivation
                    // whichever button was pressed.
                    if (item.AllowActivate)
                    {
                        item.RequestActivation = activate;
                    }
                }
            }
            catch (Exception except)
            {
                Globals.g_WPFThemes.DebugNotify(except, this);
            }
        }


        private void AnalysisWindow_Loaded(object sender, RoutedEventArgs e)
        {
            int LogKey = 0;

            try
            {
                LogKey = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".AnalysisWindow_Loaded");

                Globals.g_WPFThemes.SetWindowToTheme(this);
                Globals.g_WPFThemes.SetRadGridviewTheme(ServerGrid);
                Globals.g_WPFThemes.SetPanelToTheme(panelPage, null, null, null, true, true, false);

                ResourceManager resourceManager = new ResourceManager(Assembly.GetExecutingAssembly().GetName().Name + ".MELRADEXResources", Assembly.GetExecutingAssembly());

                // Runs from Loaded after the theme is applied, so the window is placed after the
                // theme has been set on it.
                GalbeTec.WPFScreen.FitOntoScreen(this);
            }
            catch (Exception except)
            {
                // Unlike the other handlers, this one passes no owner window to DebugNotify.
                Globals.g_WPFThemes.DebugNotify(except, null);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogKey);
            }
        }

        private void btnExportExcel_Click(object sender, RoutedEventArgs e)
        {
            int LogKey = 0;

            // Read before the try so the finally block can restore the user's choice even if the
            // dialog or export throws.
            bool daysVisibility = ServerGrid.Columns["colDays"].IsVisible;

            try
            {
                LogKey = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".btnExportExcel_Click");

                var defaultExt = "xml";
                // The format call yields "Excel Xml files (*.xml)|*.xml|All files (*.*)|*.*", and
                // FilterIndex 1 selects the Excel Xml entry.
                Microsoft.Win32.SaveFileDialog saveDialog = new Microsoft.Win32.SaveFileDialog
                {
                    DefaultExt = defaultExt,
                    Filter = String.Format("{1} files (*.{0})|*.{0}|All files (*.*)|*.*", defaultExt,  "Excel Xml"),
                    FilterIndex = 1
                };

                // ShowDialog returns a nullable bool, so only an explicit true exports; cancel
                // returns false.
                if (saveDialog.ShowDialog(this) == true)
                {
                    // The exported file leaves out the days column and includes the activated
                    // column. Both columns are set back in finally, where colActivated is always
                    // hidden again.
                    ServerGrid.Columns["colDays"].IsVisible = false;
                    ServerGrid.Columns["colActivated"].IsVisible = true;

                    // The using block closes the file before the completion alert appears.
                    using (System.IO.Stream stream = saveDialog.OpenFile())
                    {
                        ServerGrid.Export(stream, new Telerik.Windows.Controls.GridViewExportOptions()
                        {
                            Format = Telerik.Windows.Controls.ExportFormat.ExcelML,
                            ShowColumnHeaders = true,
                            ShowColumnFooters = false,
                            ShowGroupFooters = false,
                        });
                    }
                    Globals.g_WPFThemes.DisplayAlert("Your export is complete. You can open the exported file with Excel. ", this, null, WindowStartupLocation.CenterOwner);
                }
            }
            catch (Exception excpt)
            {
                Globals.g_WPFThemes.DebugNotify(excpt, this);
            }
            finally
            {
                ServerGrid.Columns["colDays"].IsVisible = daysVisibility;
                ServerGrid.Columns["colActivated"].IsVisible = false;
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogKey);
            }
        }

        private void ServerGrid_ElementExporting(object sender, Telerik.Windows.Controls.GridViewElementExportingEventArgs e)
        {
            int LogKey = 0;

            try
            {
                LogKey = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".ServerGrid_ElementExporting");

                var item = e.Element;
            }
            catch (Exception except)
            {
                Globals.g_WPFThemes.DebugNotify(except, this);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogKey);
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            int LogKey = 0;

            try
            {
                // The reflected name is "btnClose_Click", which gives the same
                // "ServerAnalysisWindow.<method>" form as the literal names used elsewhere.
                LogKey = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodBase.GetCurrentMethod().Name);

                Close();
            }
            catch (Exception except)
            {
                Globals.g_WPFThemes.DebugNotify(except, this);
            }
            finally
            {
                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(LogKey);
            }
        }

        /// <summary>
        /// Runtime subscribe to events, as a safe guard against accidental changes in the .xaml file,
        /// where events are removed or changed.
        /// </summary>
        private void SubscribeToEvents()
        {
            // Makes repeated calls harmless; only the first call attaches the handlers.
            if (EventsSubscribed) return;

            EventsSubscribed = true;

            Loaded += AnalysisWindow_Loaded;
            btnExportExcel.Click += btnExportExcel_Click;
            ServerGrid.ElementExporting += ServerGrid_ElementExporting;
            btnClose.Click += btnClose_Click;
        }
    }
}
