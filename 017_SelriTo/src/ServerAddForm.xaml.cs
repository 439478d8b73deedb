/*
 * A modal WPF dialog that collects a computer name and an optional access name for a server to
 * add, checks them, and hands them back to the caller. AddNewServer shows the window with
 * ShowDialog and, once it closes, returns what the save handler stored in m_ServerName and
 * m_AccessName. Those fields stay empty if the user cancels or closes the window, and an empty
 * result means no server was accepted. The Loaded handler applies the theme, binds the label
 * properties through DataContext, and picks the intro text by product id, product category and UI
 * culture.
 */
using ValriRiaLib;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;
using GalbeTec;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Threading;

namespace SelriTo
{
	/// <summary>
	/// Interaction logic for ServerAddForm.xaml
	/// </summary>
	internal partial class ServerAddForm : Window
	{
		#region "Data"
		
		private const string ModuleName = "ServerAddForm";
		
		/// <summary>
		/// Computer name accepted by the save handler; it stays empty unless every check in
		/// btnSaveAdd_Click passes.
		/// </summary>
		private string m_ServerName = "";

		/// <summary>
		/// Access name accepted together with m_ServerName; both are set only just before the
		/// window closes after a successful save.
		/// </summary>
		private string m_AccessName = "";
		
		#endregion

		#region "WPF Control Definition Properties"

		/// <summary>
		/// These label properties are read by XAML bindings once the Loaded handler sets
		/// DataContext to this window; each returns a message looked up by its number.
		/// </summary>
		public string LabelComputerName { get { return MELRADEXBaseSource.MELRADEX_Msg(6901); } }
		public string LabelAccessName { get { return MELRADEXBaseSource.MELRADEX_Msg(6902); } }
		public string LabelDNSName { get { return MELRADEXBaseSource.MELRADEX_Msg(6903); } }
		public string LabelDNSTooltip { get { return MELRADEXBaseSource.MELRADEX_Msg(6904); } }
		public string LabelCancel { get { return MELRADEXBaseSource.MELRADEX_Msg(3); } }
		public string LabelSave { get { return MELRADEXBaseSource.MELRADEX_Msg(6905); } }

		#endregion

		#region "Contructor"

		public ServerAddForm()
		{
			// SubscribeToEvents must run after InitializeComponent, because it attaches handlers
			// to controls that the XAML creates.
			InitializeComponent();
			this.SubscribeToEvents();
		}

		#endregion

		#region "Methods"
		
		public string AddNewServer(ref string AccessName)
		{
			string retval = null;
			int tid = 0;
			// The ref value is reset first, so a caller never gets back the access name it passed
			// in.
			AccessName = "";
			try
			{
				tid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("ServerAddForm.AddNewServer", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);
				this.ShowDialog();
			}
			catch (Exception exc)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
			}
			finally
			{
				// Running in finally, these copies happen even if ShowDialog throws, so the caller
				// still receives the fields, which are empty strings unless a save succeeded.
				retval = this.m_ServerName;
				AccessName = this.m_AccessName;
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tid);
			}
			return retval;
		}
		#endregion
	
		#region "Event Handlers"
		
		/// <summary>
		/// With this flag, a second call to SubscribeToEvents attaches nothing, which keeps each
		/// handler from running twice per event.
		/// </summary>
		private bool EventsSubscribed = false;
		private void SubscribeToEvents()
		{
			if (this.EventsSubscribed)
				return;
			this.EventsSubscribed = true;
			this.Loaded += new System.Windows.RoutedEventHandler(this.ServerAddForm_Loaded);
			this.btnSaveAdd.Click += new System.Windows.RoutedEventHandler(this.btnSaveAdd_Click);
			this.btnCancelAdd.Click += new System.Windows.RoutedEventHandler(this.btnCancelAdd_Click);
			this.SizeChanged += new System.Windows.SizeChangedEventHandler(this.ServerAddForm_SizeChanged);
			this.txtComputerName.LostFocus += new System.Windows.RoutedEventHandler(this.txtComputerName_LostFocus);
		}

		#region "Window Event Handlers"

		private void ServerAddForm_Loaded(object sender, RoutedEventArgs e)
		{
			int tid = 0;
			try
			{
				tid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("ServerAddForm.ServerAddForm_Loaded", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);

				ClientConfigGlobals.g_WPFThemes.SetWindowToTheme(this);
				ClientConfigGlobals.g_WPFThemes.SetPanelToTheme(this.panelPage, null, null, null, true, true, false);
				this.DataContext = this;
				// The culture check only matters for products other than the two agent ids; a
				// culture name such as "en-US" counts as English.
				bool svwEnglish = Thread.CurrentThread.CurrentUICulture.Name.StartsWith("en");
				Title = MELRADEXBaseSource.MELRADEX_Msg(6906);
				// For other products with an English UI, lblIntro1 keeps whatever text the XAML
				// gives it.
				if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == LandaRia.MELRADEXBase.ProductIds.SPIDBAgents
							|| ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == (LandaRia.MELRADEXBase.ProductIds.MFTAgent))
				{
					if (ClientConfigGlobals.ServiceSet.clsValriRia.ProductCategory == LandaRia.MELRADEXBase.ProductCategories.BackupAndReplication)
					{
						this.lblIntro1.Text = "Add a SureSync MFT Hub that defines jobs that synchronize with this machine. ";
					}
					else
					{
						this.lblIntro1.Text = MELRADEXBaseSource.MELRADEX_Msg(6907) + MELRADEXBaseSource.MELRADEX_Msg(6908);
					}
				}
				else if (svwEnglish == false)
				{
					// non English subtitles here
					if (MELRADEXBaseSource.cMELRADEX.IsMFT)
					{
						this.lblIntro1.Text = "Add only machines that are running a MFT Hub Service. These are the machines that are running your jobs and, hence, have job status available. ";
					}
					else
					{
						this.lblIntro1.Text = "Add only machines running a SureSync Scheduler Service. These are the machines that are running your jobs and, hence, have job status available. ";
					}
				}
				// The second and third intro lines are set the same way for every product and
				// culture.
				lblIntro2.Text = MELRADEXBaseSource.MELRADEX_Msg(6910) + MELRADEXBaseSource.MELRADEX_Msg(6911)
					+ MELRADEXBaseSource.MELRADEX_Msg(6912);
				lblIntro3.Text = MELRADEXBaseSource.MELRADEX_Msg(6913) + MELRADEXBaseSource.MELRADEX_Msg(6914);
				txtComputerName.Focus();
			}
			catch (Exception exc)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tid);
			}
		}

		/// <summary>
		/// btnCancelAdd_Click - Cancel Changes Button OnClick Event
		///</summary>
		///<param name="sender"></param>
		///<param name="e"></param>
		///<remarks></remarks>
		private void btnCancelAdd_Click(object sender, RoutedEventArgs e)
		{
			int tid = 0;
			try
			{
				tid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("ServerAddForm.btnCancelAdd_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);

				this.Close();
			}
			catch (Exception exc)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tid);
			}
		}

		/// <summary>
		/// The checks run in order, and each failing one shows an alert and returns without
		/// closing, so the typed values stay in place for the user to edit and retry.
		/// </summary>
		private void btnSaveAdd_Click(object sender, RoutedEventArgs e)
		{
			int tid = 0;
			try
			{
				tid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("ServerAddForm.btnSaveAdd_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);

				// The name is trimmed and one leading UNC prefix is removed, so "  \\HOST01 "
				// becomes "HOST01" before the empty and duplicate checks run.
				this.txtComputerName.Text = this.txtComputerName.Text.Trim();
				if (this.txtComputerName.Text.StartsWith(@"\\"))
				{
					this.txtComputerName.Text = this.txtComputerName.Text.Substring(2);
				}
				if (string.IsNullOrEmpty(this.txtComputerName.Text))
				{
					// Machine name is required
					ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(4672), this);
					return;
				}
				if (this.txtAccessName.Text != null)
				{
					this.txtAccessName.Text = this.txtAccessName.Text.Trim();
				}
				bool machineExists = false;
				// Loaded servers are compared case-insensitively, so "host01" is rejected when
				// "HOST01" is already present.
				foreach (var server in ClientConfigGlobals.g_Servers)
				{
					if (server.ComService.MachineName.ComputerName.Equals(txtComputerName.Text, StringComparison.InvariantCultureIgnoreCase))
					{
						machineExists = true;
						break;
					}
				}
				if (machineExists)
				{
					ClientConfigGlobals.g_WPFThemes.DisplayAlert(MELRADEXBaseSource.MELRADEX_Msg(6272) + MELRADEXBaseSource.MELRADEX_Msg(6273));
					return;
				}
				// A name containing a dot needs the user's confirmation; declining returns and
				// keeps the dialog open.
				if (this.txtComputerName.Text.Contains("."))
				{
					if (!ClientConfigGlobals.g_WPFThemes.DisplayConfirm(MELRADEXBaseSource.MELRADEX_Msg(6274) + MELRADEXBaseSource.MELRADEX_Msg(6275) + MELRADEXBaseSource.MELRADEX_Msg(6276), this))
					{
						return;
					}
				}

				// A blank access name defaults to the computer name, and "." or "localhost" in any
				// letter case becomes the local machine's name. The computer name itself is left
				// as typed.
				if (this.txtAccessName.Text == null || this.txtAccessName.Text.Length == 0)
				{
					this.txtAccessName.Text = this.txtComputerName.Text;
				}
				if (this.txtAccessName.Text == "." || this.txtAccessName.Text.ToUpperInvariant() == "LOCALHOST")
				{
					this.txtAccessName.Text = MachineName.LocalMachine.ComputerName;
				}

				bool validWCFName = false;
				// see if the access name is valid
				try
				{
					// The net.tcp URI with port 80 is built only to test whether the access name
					// parses as a host; the Uri is discarded and no connection is made.
					Uri baseAddressTest = new Uri(string.Format(@"net.tcp://{0}:{1}", this.txtAccessName.Text, 80));
					validWCFName = true;
				}
				catch (Exception exc)
				{
					// The parse error is logged without being rethrown, so validWCFName stays
					// false and the alert below is shown.
					MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(LandaRia.MELRADEXBase.EventSeverity), default(LandaRia.MELRADEXBase.EventCategory), exc, "");
				}
				if (!validWCFName)
				{
					ClientConfigGlobals.g_WPFThemes.DisplayAlert(string.Format(MELRADEXBaseSource.MELRADEX_Msg(6915), this.txtAccessName.Text));
					return;
				}
				// validate this access name does not appear in any of our already loaded servers, but
				//	a different computer name
				DBAgentConfig accessDS = ClientConfigGlobals.ServiceSet.clsValriRia.CloneConfigDataset();
				var existingMachine = ( from server in accessDS.ServiceConfigs
						join agent in accessDS.AgentConfigs on server.ServiceConfigId equals agent.ServiceConfigId
						where server.ComputerName.ToUpper() != this.txtComputerName.Text.ToUpper() && agent.AccessName.ToUpper() == this.txtAccessName.Text.ToUpper()
						select server.ComputerName ).FirstOrDefault();
				if (!string.IsNullOrEmpty(existingMachine))
				{
					// The access name you are trying to use is already being used by a different DNS name in the configuration.
					ClientConfigGlobals.g_WPFThemes.DisplayAlert(string.Format(MELRADEXBaseSource.MELRADEX_Msg(6916), this.txtAccessName.Text, existingMachine));
					return;
				}

				// The results are stored only here, after every check has passed; AddNewServer
				// reads them once the window closes.
				this.m_ServerName = this.txtComputerName.Text;
				this.m_AccessName = this.txtAccessName.Text;
				this.Close();
			}
			catch (Exception exc)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc, "", "");
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tid);
			}
		}

		private void ServerAddForm_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
		{
			// Every resize goes through WPFScreen.FitOntoScreen so the window stays on the screen.
			WPFScreen.FitOntoScreen(this, e);
		}

		private void txtComputerName_LostFocus(object sender, RoutedEventArgs e)
		{
			int tid = 0;
			try
			{
				tid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter("ServerAddForm.txtComputerName_LostFocus", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal);

				// When the computer name box loses focus, the access name is prefilled only if it
				// is still empty, so an access name the user typed is kept. Errors here go to
				// DebugNotify rather than the assert path used by the other handlers.
				if (string.IsNullOrEmpty(this.txtAccessName.Text))
				{
					this.txtAccessName.Text = this.txtComputerName.Text;
				}
			}
			catch (Exception exc)
			{
				ClientConfigGlobals.g_WPFThemes.DebugNotify(exc, this, "", "");
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(tid);
			}
		}
		#endregion
		#endregion
	}
}
