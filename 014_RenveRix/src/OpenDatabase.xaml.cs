/*
 * Runs a modal dialog that collects the name of a SQL database, its server and instance name, and
 * optional account credentials. A caller creates the window and calls OpenExistingDatabase. That
 * method fills in a default database name, shows the dialog and returns true only when
 * cmdImport_Click has checked the input and accepted it. cmdImport_Click leaves the dialog open
 * while either required name is blank. The constructor applies the theme and attaches the handlers
 * once, so resizing keeps the window fitted to the screen. Both the import and open paths wrap
 * their work in MELRADEXEnter/MELRADEXExit trace calls.
 */
using Microsoft.Win32;
using SPILicenseLib;
using LandaRia;
using System;
using System.Data.SqlClient;
using System.Resources;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using static LandaRia.MELRADEXBase;
using static RenveRix.Globals;
using static MELRADEXBaseSource;
using static GalbeTec.WPFScreen;
using Constants = LandaRia.SPIConstants;
using Controls = Telerik.Windows.Controls;

namespace RenveRix
{
    public partial class OpenDatabase : Window
    {
        #region Control variables

        const string ModuleName = "OpenDatabase";
        bool EventsSubscribed = false;
        #endregion

        #region cmdCancel
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // With ShowDialog, setting DialogResult closes the window, so OpenExistingDatabase
            // gets false back.
            DialogResult = false;
        }
        #endregion

        #region cmdImport
        private void cmdImport_Click(object sender, RoutedEventArgs e)
        {
            // Starts at 0 so the finally block has a value to pass to MELRADEXExit even if
            // MELRADEXEnter throws.
            int TraceIndex = 0;

            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("OpenDatabase.cmdImport_Click");

                //=========================
                // Do simple editing validation.

                txtDbName.Text = txtDbName.Text.Trim();
                // A blank name (after trimming) shows an alert, moves focus back to the field and
                // returns without setting DialogResult, so the dialog stays open for correction.
                if (txtDbName.Text.Length == 0)
                {
                    g_WPFThemes.DisplayAlert("Must specify the name of your SQL database. ");
                    txtDbName.Focus();
                    return;
                }

                txtServerName.Text = txtServerName.Text.Trim();
                if (txtServerName.Text.Length == 0)
                {
                    g_WPFThemes.DisplayAlert("Must specify the server and instance name of your SQL database. ");
                    txtServerName.Focus();
                    return;
                }

                // Account and password are optional and are only trimmed; leading or trailing
                // spaces in either are dropped before the caller reads them.
                txtAccount.Text = txtAccount.Text.Trim();
                txtPassword.Password = txtPassword.Password.Trim();

                // Closes the dialog, and ShowDialog in OpenExistingDatabase returns true.
                DialogResult = true;
                return;
            }

            catch (SqlException f)
            {
                if (txtAccount.Text.Trim().Length > 0 && f.Message.Contains("Login failed"))
                {
                    MELRADEXException caught = new MELRADEXException(cMELRADEX, f, 0,
                        "Your SQL account login was rejected. Make sure your have enabled SQL account logins on your database server. ",
                        MELRADEXBase.EventSeverity.Error,
                        EventCategory.Security,
                        "");
                    g_WPFThemes.DebugNotify(caught, this);
                }
                else
                {
                    g_WPFThemes.DebugNotify(f, this);
                }
            }

            catch (Exception f)
            {
                g_WPFThemes.DebugNotify(f, this);
            }

            finally
            {
                // Runs on every exit, including the early validation returns, so each Enter is
                // paired with one Exit.
                cMELRADEX.MELRADEXExit(TraceIndex);
            }
        }
        #endregion 

        #region Interface

        /// <summary>
        /// Returns true only when the user accepts valid input. Cancel, closing the window or any
        /// exception gives false, and exceptions are reported through DebugNotify.
        /// </summary>
        public bool OpenExistingDatabase()
        {
            bool Result = false;

            int TraceIndex = 0;

            Result = false;

            try
            {
                TraceIndex = cMELRADEX.MELRADEXEnter("OpenDatabase.OpenExistingDatabase");

                Title = "Select Database";
                // The default name is shown already filled in and the user can change it; focus
                // goes to the server field, which has no default.
                txtDbName.Text = "SureSync";
                txtServerName.Focus();

                //=====================
                // Make user specify existing database.

                if (ShowDialog().Value)
                {
                    Result = true;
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

            return Result;
        }
        #endregion 

        #region Constructor / Destructor
        public OpenDatabase()
        {
            // Must run first: the named controls used by the theme calls and SubscribeToEvents
            // exist only after InitializeComponent.
            InitializeComponent();

            g_WPFThemes.SetWindowToTheme(this);
            g_WPFThemes.SetPanelToTheme(panelOptions);

            SubscribeToEvents();

        }
        #endregion

        #region Events

        private void OpenDatabase_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Runs on every resize, so a window grown past the screen is fitted back onto it.
            FitOntoScreen(this, e);
        }
        
        #endregion

        #region Utility

        private void SubscribeToEvents()
        {
            // Guards against attaching the handlers twice, which would run cmdImport_Click twice
            // per click.
            if (EventsSubscribed)
            {
                return;
            }

            EventsSubscribed = true;

            cmdImport.Click += cmdImport_Click;
            SizeChanged += OpenDatabase_SizeChanged;
        }
        #endregion
    }
}
