/*
 * Lists the roots collected from every loaded database, each matched to the server activation
 * record it belongs to, beside a legend that maps database numbers to instance and database name.
 * A caller invokes DisplayRoots. It binds the window to itself, builds the legend from
 * Globals.g_DatabaseList, fills RootList through LoadRootList and then shows the window without
 * blocking. When the window loads, the handler applies themes and fits the window onto the screen.
 * RootList stays one ObservableCollection for the window's life, so the grid updates as it is
 * cleared and refilled. The export button saves the grid's contents as an ExcelML file.
 */
using Microsoft.Win32;
using SPILicenseLib;
using LandaRia;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.SqlClient;
using System.Data.Sql;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using System.Xml;
using System.Xml.Serialization;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using static GalbeTec.WPFDataGrid;
using static RenveRix.Globals;
using static MELRADEXBaseSource;
using static GalbeTec.WPFScreen;
using Constants = LandaRia.SPIConstants;
using Controls = Telerik.Windows.Controls;

namespace RenveRix
{
    public partial class RootAnalysisWindow : Window
    {
        #region Control variables

        const string ModuleName = "RootAnalysisWindow";
        bool EventsSubscribed = false;
        #endregion

        #region Interface
        /// <summary>
        /// A plain auto-property with no change notification, which is why DisplayRoots resets
        /// DataContext after assigning it.
        /// </summary>
        public string DatabaseLegend { get; set; }

        /// <summary>
        /// Created once and never replaced, only cleared and refilled, so bindings made against it
        /// keep working.
        /// </summary>
        public ObservableCollection<RootReference> RootList { get; set; } = new ObservableCollection<RootReference>();

        #endregion 

        #region Constructor / Destructor
        public RootAnalysisWindow()
        {
            InitializeComponent();
            SubscribeToEvents();
        }
        #endregion

        #region AnalysisWindow event handlers

        /// <summary>
        /// Runs when the window loads, after Show in DisplayRoots, so theming and screen fitting
        /// happen once the content is already bound.
        /// </summary>
        private void AnalysisWindow_Loaded(object sender, RoutedEventArgs e)
        {
            int TraceIndex = 0;
            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow.AnalysisWindow_Loaded");

                //======================
                // Set color themes

                g_WPFThemes.SetWindowToTheme(this);
                g_WPFThemes.SetRadGridviewTheme(gridRoots);
                g_WPFThemes.SetPanelToTheme(panelPage);

                string ResourceName = Assembly.GetExecutingAssembly().GetName().Name + ".SPIResources";
                ResourceManager ResourceMgr = new ResourceManager(ResourceName, Assembly.GetExecutingAssembly());

                //=====================
                // Make sure window size and position is on the visible screen.

                FitOntoScreen(this);
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }
        #endregion 

        #region Roots Tab

        #region Interface 

        /// <summary>
        /// Public entry point. The order matters: the legend and the root list are filled before
        /// Show, so the window first appears with its data. Example: a database numbered 1 on
        /// instance SRV\SQL named Main adds the legend line "1 - SRV\SQL Main". With an empty
        /// database list the legend is an empty string.
        /// </summary>
        public void DisplayRoots()
        {
            int TraceIndex = 0;
            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow.DisplayRoots");

                // Binds the window to its own properties, so the legend text and the grid resolve
                // against DatabaseLegend and RootList.
                DataContext = this;

                //==============================
                // Populate database legend

                StringBuilder sb = new StringBuilder(4096);
                foreach (DatabaseData Item in Globals.g_DatabaseList)
                {
                    // Adds a separator only before the second and later entries, so the legend has
                    // no leading or trailing blank line.
                    if (sb.Length > 0)
                    {
                        sb.Append(Environment.NewLine);
                    }
                    sb.AppendFormat("{0} - {1} {2}", Item.DatabaseNumber, Item.DatabaseInstance, Item.DatabaseName);
                }
                DatabaseLegend = sb.ToString();
                // Rebinds so the legend binding reads the new legend.
                DataContext = null;
                DataContext = this;

                // Fills RootList before the window is shown.
                LoadRootList();

                // Non-modal: returns at once, leaving the window open alongside its owner.
                Show();
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp, this);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }
        #endregion 

        #region Utility

        #region LoadRootList

        ///======================
        /// <summary>
        /// Translates raw Root Backup selection info into records to display to user.
        /// </summary>
        private void LoadRootList()
        {
            // Gets the activations for all databases, then keeps only roots whose (DatabaseNumber,
            // ServerId) pair matches an activation. Each kept root is linked to its activation,
            // and the list is sorted for display. The status message returned by
            // LoadServerActivations goes to txtActivateInfo whether or not roots match.
            int TraceIndex = 0;
            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow.LoadRootList");

                string ReturnMsg = "";

                //==================
                // Get all computers for all databases.

                List<ServerActivationItem> ActivationList = Globals.LoadServerActivations(ref ReturnMsg);

                txtActivateInfo.Text = ReturnMsg;

                //==================
                // Process all root job reference info that was collected to make final list.

                List<RootReference> filtered = new List<RootReference>();

                foreach (var DBItem in Globals.g_DatabaseList)
                {
                    foreach (var RootItem in DBItem.RootList)
                    {
                        // ServerId alone is compared only within one database, because the same id
                        // can appear in several. If more than one activation matches, the first
                        // one in list order is used.
                        var serverItem = ActivationList.Where(s => s.DatabaseNumber == DBItem.DatabaseNumber && s.ServerId == RootItem.ServerId).FirstOrDefault();
                        if (serverItem == null)
                        {
                            // A root with no matching activation is left out of the grid; it is
                            // logged only when logging is active.
                            if (cMELRADEX.cMELRADEXLog.LogIsActive)
                            {
                                cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("ServerItem was not found for DatabaseNumber={0:n0}, ServerId={1:n0}", DBItem.DatabaseNumber, RootItem.ServerId));
                            }
                            continue;
                        }
                        // RootItem is the object held in DBItem.RootList, so this link can also be
                        // seen through g_DatabaseList.
                        RootItem.ServerActivationItem = serverItem;
                        filtered.Add(RootItem);
                    }
                }

                // Sorting runs after filtering, so ServerActivationItem is never null here. Keys
                // in order: computer, product short name, job, root path, database number.
                // Example: two roots differing only in database number 2 and 1 list the number 1
                // first.
                filtered = filtered.OrderBy(s => s.ServerActivationItem.ComputerName)
                    .ThenBy(s => s.ServerActivationItem.ProductShortName)
                    .ThenBy(s => s.JobName)
                    .ThenBy(s => s.RootPath)
                    .ThenBy(s => s.ServerActivationItem.DatabaseNumber)
                    .ToList();

                //===============
                // Display results.

                RootList.Clear();
                // Refills the existing collection rather than assigning a new one, so the grid
                // keeps its binding to RootList.
                foreach (RootReference Item in filtered)
                {
                    RootList.Add(Item);
                }
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp, this);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }
        #endregion


        #endregion

        #region Roots Tab Events

        /// <summary>
        /// Asks for a file name and writes the grid to it as ExcelML. With the format arguments
        /// filled in, the filter reads "Excel Xml files (*.xml)|*.xml|All files (*.*)|*.*".
        /// Cancelling the dialog does nothing.
        /// </summary>
        private void btnExportExcel_Click(object sender, RoutedEventArgs e)
        {
            int TraceIndex = 0;
            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow.btnExportExcel_Click");

                string DefaultExtension = "xml";
                SaveFileDialog dlg = new SaveFileDialog()
                {
                    DefaultExt = DefaultExtension,
                    Filter = String.Format("{1} files (*.{0})|*.{0}|All files (*.*)|*.*", DefaultExtension, "Excel Xml"),
                    FilterIndex = 1
                };

                if (dlg.ShowDialog(this).Value)
                {
                    // The stream is disposed before the completion alert, so the file is written
                    // out and closed when the user is told it can be opened.
                    using (Stream stream = dlg.OpenFile())
                    {
                        // Column headers are exported, but column footers and group footers are
                        // not.
                        gridRoots.Export(stream, new GridViewExportOptions()
                        {
                            Format = ExportFormat.ExcelML,
                            ShowColumnHeaders = true,
                            ShowColumnFooters = false,
                            ShowGroupFooters = false,
                        });
                    }

                    g_WPFThemes.DisplayAlert("Your export is complete. You can open the exported file with Excel. ", this, null, WindowStartupLocation.CenterOwner);
                }
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp, this);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }

        private void ServerGrid_ElementExporting(object sender, GridViewElementExportingEventArgs e)
        {
            int TraceIndex = 0;
            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow.ServerGrid_ElementExporting");

                var value = e.Element;
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp, this);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }

        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            int TraceIndex = 0;
            try
            {
                // Builds the trace name "RootAnalysisWindow.btnClose_Click" from reflection, not
                // from a literal string.
                TraceIndex = cMELRADEX.MELRADEXEnter("RootAnalysisWindow." + System.Reflection.MethodBase.GetCurrentMethod().Name);

                Close();
            }

            catch (Exception Exp)
            {
                g_WPFThemes.DebugNotify(Exp, this);
            }

            finally
            {
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }
        #endregion 

        #endregion

        #region Utility

        private void SubscribeToEvents()
        {
            // Makes sure each handler is attached only once, so Loaded and the button clicks run
            // their handler a single time.
            if (EventsSubscribed)
            {
                return;
            }

            EventsSubscribed = true;

            Loaded += AnalysisWindow_Loaded;

            btnExportExcel.Click += btnExportExcel_Click;

            gridRoots.ElementExporting += ServerGrid_ElementExporting;

            btnClose.Click += btnClose_Click;
        }
        #endregion
    }

    #region RootReference class
    /// <summary>
    /// Contains info about a suresync root reference found in a database.
    /// </summary>
    public class RootReference
    {
        /// <summary>
        /// Together with the owning database number, this is the key LoadRootList uses to find the
        /// root's activation.
        /// </summary>
        public int ServerId { get; set; }
        public int AgentId { get; set; }
        public string ServerName { get; set; }
        public string AgentName { get; set; }
        public string JobName { get; set; }
        public string RootPath { get; set; }
        /// <summary>
        /// Null until LoadRootList links the root to a matching activation; roots without a match
        /// never reach the grid.
        /// </summary>
        public ServerActivationItem ServerActivationItem { get; set; }
    }
    #endregion
}
