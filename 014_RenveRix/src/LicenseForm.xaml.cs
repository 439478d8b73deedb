/*
 * Builds and shows the license summary window: DisplayLicenses fills the labels, message box and
 * grid from Globals.g_cMELRADEXLicense and then opens the window modally. LoadLicenseDisplay walks
 * every product summary in turn. For each one it decides whether the product is licensed itself or
 * through a parent product, and matches servers from Globals.g_DatabaseList by product flag. It
 * adds their usage and licensed counts to the summary and its ActiveMachines map, and turns the
 * result into a LicenseItem row in m_Licenses, which the grid shows through the LicenseView
 * resource. It then calls CalcNumActivated for each licensed product to total activations.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using Telerik.Windows.Controls;
using LandaRia;
using GalbeTec;
using ProductIds = LandaRia.MELRADEXBase.ProductIds;
using ProductFlags = ElvaVo.MFTEnums.ProductFlags;
using SPI_LicenseSummary = SPILicenseLib.SPILicense.SPI_LicenseSummary;
using SPI_ActiveMachine = SPILicenseLib.SPILicense.SPI_ActiveMachine;
using Activations_Flags = SPILicenseLib.SPILicense.Activations_Flags;

namespace RenveRix
{
	using static MELRADEXBaseSource;

	/// <summary>
	/// Interaction logic for LicenseForm.xaml
	/// </summary>
	public partial class LicenseForm
	{
		/// <summary>
		/// Prefix for the method names passed to the enter/exit trace calls.
		/// </summary>
		private const string ModuleName = "LicenseForm";
		/// <summary>
		/// Guard so SubscribeToEvents attaches handlers only once; a second attach would make each
		/// handler run twice per event.
		/// </summary>
		private bool EventsSubscribed = false;
		/// <summary>
		/// Grid rows; LoadLicenseDisplay clears and refills this list, and being observable, the
		/// bound view picks up each added row.
		/// </summary>
		private ObservableCollection<LicenseItem> m_Licenses = new ObservableCollection<LicenseItem>();


		/// <summary>
		/// Construct LicenseForm
		/// </summary>
		public LicenseForm()
		{
			// Must run first: the LicenseView resource and named controls such as btnServers do
			// not exist until the XAML is loaded.
			InitializeComponent();
			// Bind outside variable to the CollectionViewSource so license list can be updated.
			((System.Windows.Data.CollectionViewSource)Resources["LicenseView"]).Source = m_Licenses;
			SubscribeToEvents();
		} // end of LicenseForm constructor


		/// <summary>Initialize license display using the messages and other information
		/// contained in Globals.g_cMELRADEXLicense</summary>
		public void DisplayLicenses(string LicMsgs)
		{
			// Stays 0 if the enter call throws, so the exit call below still gets a value.
			int trcLvl = 0;
			try {   // Method trace
				trcLvl = cMELRADEX.MELRADEXEnter(ModuleName + ".DisplayLicenses", MELRADEXBase.EnterExitTraceLevels.Low);

				LoadLicenseDisplay(LicMsgs);
				// Modal. LoadLicenseDisplay catches its own exceptions, so the dialog still opens
				// after a partial load.
				ShowDialog();

			} catch (Exception exc) {
				Globals.g_WPFThemes.DebugNotify(exc, this);
			}
			// Placed after the catch so the trace exit runs whether or not an exception was
			// caught.
			cMELRADEX.MELRADEXExit(trcLvl);

		} // end of DisplayLicenses(string LicMsgs)


		/// <summary>
		/// Fills the header labels, grid rows and messages; it changes the summary counts and
		/// ActiveMachines as it counts machines from the database list.
		/// </summary>
		private void LoadLicenseDisplay(string LicMsgs)
		{
			int trcLvl = 0;
			// Collects overage and expiry warnings across all products, appended to LicMsgs at the
			// end.
			string extraMsgs = null;
			long DaysTilExpire = 0;
			string ProductName = "";
			try {
				trcLvl = cMELRADEX.MELRADEXEnter(ModuleName + ".LoadLicenseDisplay", MELRADEXBase.EnterExitTraceLevels.Low);

				txtLicensedCompany.Content = string.Format("Organization: {0}", Globals.g_cMELRADEXLicense.LicensedOrgName) + Environment.NewLine +
					string.Format("Licenses updated {0:yyyy-MM-dd}", Globals.g_cMELRADEXLicense.PackageCreateDate);
				txtLicenseGroup.Content = string.Format("License Group: {0}", Globals.g_cMELRADEXLicense.LicensedGroupName);
				txtOrgId.Content = string.Format("Organization Id: {0}", Globals.g_cMELRADEXLicense.LicensedOrgId);

				// Cleared so a repeated load does not duplicate rows.
				m_Licenses.Clear();
				// Products that hold their own license; used both for the rider check and for the
				// activation totals below.
				List<ProductIds> licensedProducts = Globals.g_cMELRADEXLicense.ProductsAllowingActivation;

				if ( cMELRADEX.cMELRADEXLog.LogIsActive ) {
					foreach (var dbdata in Globals.g_DatabaseList) {
						foreach (ServerReference svrRef in dbdata.ServerList)
							cMELRADEX.cMELRADEXLog.InsertMsg(svrRef.ToString());
					}
				}

				extraMsgs = "";
				// One pass per product summary; each may produce one grid row.
				foreach (var licPair in Globals.g_cMELRADEXLicense.LicenseSummaries) {
					ProductIds prodId = licPair.Key;
					SPI_LicenseSummary summary = licPair.Value;

					// Determine if license is available for use directly or through another product.
					bool isLicensed = false;
					// Some products have no license of their own. DirSync, SqlDir and MELRADEXDel
					// ride on MELRADEXDir, the Light variants on MELRADEXDirLight, and SPVAnl on
					// SPVPlus.
					if (licensedProducts.Contains(prodId)) {
						isLicensed = true;
					} else {
						// Rider products count as licensed when their parent is, e.g. SqlDir is
						// not in the list but MELRADEXDir is, so isLicensed becomes true.
						switch (prodId) {
						case ProductIds.MELRADEXDirSync:
						case ProductIds.SqlDir:
						case ProductIds.MELRADEXDel:
							isLicensed = licensedProducts.Contains(ProductIds.MELRADEXDir);
							break;
						case ProductIds.MELRADEXDirSyncLight:
						case ProductIds.SqlDirLight:
						case ProductIds.SPIDDel:
							isLicensed = licensedProducts.Contains(ProductIds.MELRADEXDirLight);
							break;
						case ProductIds.SPVAnl:
							isLicensed = licensedProducts.Contains(ProductIds.SPVPlus);
							break;
						default:
							// All other products
							break;
						}
					}


					// Ensures the map exists so the Count, ContainsKey and Add calls below cannot
					// hit null.
					if (summary.ActiveMachines == null) {
						summary.ActiveMachines = new Dictionary<string, SPI_ActiveMachine>();
					}

					// Increase summary counts, from licenses found in database.
					ProductFlags prodFlags = 0;
					// Maps the product to the flag bit tested against each server's ProductUse and
					// LicensedUse; products not listed keep 0, so only machines already in
					// ActiveMachines match.
					switch (licPair.Key) {
					case ProductIds.MELRADEXDir:
					case ProductIds.MELRADEXDirLight:
						prodFlags = ProductFlags.spdDir;
						break;
					case ProductIds.MELRADEXDirSync:
					case ProductIds.MELRADEXDirSyncLight:
						prodFlags = ProductFlags.spdServer;
						break;
					case ProductIds.MELRADEXDel:
					case ProductIds.SPIDDel:
						prodFlags = ProductFlags.spdDel;
						break;
					case ProductIds.SqlDir:
					case ProductIds.SqlDirLight:
						prodFlags = ProductFlags.spdSqlDir;
						break;
					case ProductIds.SPVPlus:
					case ProductIds.SPVPerf:
						prodFlags = ProductFlags.spdSLM;
						break;
					case ProductIds.SPVAnl:
						prodFlags = ProductFlags.spdSLMAnl;
						break;
					case ProductIds.TelLog:
					case ProductIds.TelLogLight:
						prodFlags = ProductFlags.spdTelLog;
						break;
					case ProductIds.TelHost:
					case ProductIds.DirHist:
						prodFlags = ProductFlags.spdDirHist;
						break;
					default:
						break;
					}
					if ( cMELRADEX.cMELRADEXLog.LogIsActive ) {
						cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("ProductFlag={0}", prodFlags) + Environment.NewLine + summary.ToString());
					}

					// Create display item from licensing summary.
					// Create summary for display, displaying based on the license groups available.
					LicenseItem item = null;
					// A row is made only if the product is licensed or shows some use or count;
					// otherwise item stays null and nothing is added.
					if (isLicensed || summary.ActiveMachines.Count > 0 || summary.Workstations > 0 || summary.Servers > 0) {
						ProductName = cMELRADEX.MELRADEX_ProductNameAndVersionFromId(prodId);
						item = new LicenseItem { ProductName = ProductName, ProductId = prodId };

						// Shows the expiration only when it is a real date, not one of the zero
						// markers or at or above DBDateSafeMax, and licenses exist at this point.
						if (summary.Expiration != MELRADEXBase.DateZero && summary.Expiration != MELRADEXBase.DBDateZero &&
							summary.Expiration < MELRADEXBase.DBDateSafeMax &&
							(summary.Servers + summary.Workstations) > 0) {
							item.Expiration = summary.Expiration.ToShortDateString();
						}
						// Formatted before the machine loop below, so this column uses the
						// summary's server count as it stood before database servers were added.
						item.Servers = string.Format("{0:n0}", summary.Servers);
						item.TrialServers = string.Format("{0:n0}", summary.TrialServers);

						// Track upper-cased names already counted, so a machine listed in several
						// databases adds to used and licensed totals once per product.
						var serversCounted = new HashSet<string>();
						var LicensedCounted = new HashSet<string>();

						foreach (var dbdata in Globals.g_DatabaseList) {
							foreach (ServerReference svr in dbdata.ServerList) {
								// Upper-cased so lookups and new keys in ActiveMachines use one
								// form of the name.
								string uComputerName = svr.ServerName.ToUpperInvariant();
								if ((svr.ProductUse & prodFlags) != 0 ||
									(svr.LicensedUse & prodFlags) != 0 ||
									summary.ActiveMachines.ContainsKey(uComputerName) ) {
									SPI_ActiveMachine amInfo = null;
									// A machine not yet in the summary gets a new entry marked as
									// coming from a temporary license, not the primary one.
									if (!summary.ActiveMachines.TryGetValue(uComputerName, out amInfo)) {
										amInfo = new SPI_ActiveMachine {
											ComputerName = uComputerName,
											FromTempLicense = true, FromPrimaryLicense = false
										};
										summary.ActiveMachines.Add(uComputerName, amInfo);
									}

									// Usage count: the server runs this product.
									if (( svr.ProductUse & prodFlags ) != 0 &&
										!serversCounted.Contains(uComputerName)) {
										serversCounted.Add(uComputerName);
										amInfo.NICMAC = svr.OSVersion;
										if (svr.RequiresActivation) {
											amInfo.Flags = Activations_Flags.spaTempLicense;
										}

										// Flag if is permanent license
										if (amInfo.ActivationId == Guid.Empty) {
											amInfo.FromTempLicense = true;
										} else {
											amInfo.FromPrimaryLicense = true;
										}
										if (svr.IsServer) {
											amInfo.ServerCount = 1;
											summary.UsedServers += 1;
										} else {
											amInfo.WorkstationCount = 1;
											summary.UsedWrksta += 1;
										}
									}

									// Count number of licenses in licensing database.
									if (( svr.LicensedUse & prodFlags) != 0 &&
										!LicensedCounted.Contains(uComputerName)) {
										LicensedCounted.Add(uComputerName);
										amInfo.IsLicensed = true;
										if (svr.IsServer) {
											amInfo.ServerCount = 1;
											summary.Servers += 1;
											if ((amInfo.Flags & Activations_Flags.spaTrialLicense) != 0) summary.TrialServers += 1;
											// Any stored expiration other than DBDateZero marks
											// the license as temporary.
											if (amInfo.Expiration != MELRADEXBase.DBDateZero) {
												summary.TempServers += 1;
											}
										} else {
											amInfo.WorkstationCount = 1;
											summary.Workstations += 1;
											if ((amInfo.Flags & Activations_Flags.spaTrialLicense) != 0) summary.TrialWrksta += 1;
											if (amInfo.Expiration != MELRADEXBase.DBDateZero) {
												summary.TempWorkstations += 1;
											}
										}
									}
								}
							} // foreach svr
						} // foreach dbdata
						// For the directory products, used servers are left blank when none are
						// licensed and at most 2 are in use, e.g. Servers 0, UsedServers 2 gives
						// "", UsedServers 3 gives "3".
						if (prodId == ProductIds.MELRADEXDir || prodId == ProductIds.MELRADEXDirLight) {
							if (summary.Servers == 0 && summary.UsedServers <= 2) {
								item.UsedServers = "";
							} else {
								item.UsedServers = string.Format("{0}", summary.UsedServers);
							}
						} else {
							item.UsedServers = string.Format("{0}", summary.UsedServers);
						}
						item.WorkStations = string.Format("{0:n0}", summary.Workstations);
						item.TrialWorkStations = string.Format("{0:n0}", summary.TrialWrksta);
						// Used workstations are left blank for the directory products when no
						// workstation licenses exist.
						if (prodId == ProductIds.MELRADEXDir || prodId == ProductIds.MELRADEXDirLight) {
							if (summary.Workstations == 0) {
								item.UsedWorkStations = "";
							} else {
								item.UsedWorkStations = string.Format("{0:n0}", summary.UsedWrksta);
							}
						} else {
							item.UsedWorkStations = string.Format("{0:n0}", summary.UsedWrksta);
						}

						item.UsedUndetermined = string.Format("{0:n0}", summary.UsedUndetermined);
						// A zero Limit1Total means no byte limit, so the cell is blank; e.g. total
						// 10 GB with 4 GB used shows the remaining 6 GB as text.
						if (summary.Limit1Total != decimal.Zero) {
							if (summary.Limit1TotalCurrent >= summary.Limit1Total) {
								item.BytesLeft = "Limit Exceeded";
							} else {
								item.BytesLeft = cMELRADEX.MELRADEX_ByteCountToString(summary.Limit1Total - summary.Limit1TotalCurrent);
							}
						} else {
							item.BytesLeft = "";
						}

						// With no server licenses, up to 2 used servers give no warning; e.g.
						// Servers 0, UsedServers 3 reports exceeded by 3.
						if ( summary.UsedServers > summary.Servers) {
							if (summary.Servers > 0) {
								extraMsgs += string.Format("You have exceeded your {0} Server license count by {1} licenses. ", ProductName, summary.UsedServers - summary.Servers) + Environment.NewLine;
								item.DisplayAlertIcon = true;
							} else if (summary.UsedServers > 2) {
								extraMsgs += string.Format("You have exceeded your {0} Server license count by {1} licenses. ", ProductName, summary.UsedServers - summary.Servers) + Environment.NewLine;
								item.DisplayAlertIcon = true;
							}
						}

						if (summary.UsedWrksta > summary.Workstations) {
							// For the directory products, workstation overage is reported only
							// when no server licenses exist.
							if ((prodId != ProductIds.MELRADEXDir && prodId != ProductIds.MELRADEXDirLight) || summary.Servers == 0) {
								extraMsgs += string.Format("You have exceeded your {0} Workstation license count by {1} licenses. ", ProductName, summary.UsedWrksta - summary.Workstations) + Environment.NewLine;
								item.DisplayAlertIcon = true;
							}
						}

						// An expiring paid license makes the Expire column visible and flags the
						// row; under 20 days the message gives the day count, e.g. expiring in 5
						// days gives "expires in 5 days, on <date>".
						if ((summary.Servers + summary.Workstations) > 0 && summary.Expiration != MELRADEXBase.DateZero && summary.Expiration != MELRADEXBase.DBDateZero && summary.Expiration < MELRADEXBase.DBDateSafeMax) {
							ExpireColumn.IsVisible = true;
							item.DisplayAlertIcon = true;
							DaysTilExpire = ( summary.Expiration - DateTime.Today).Days;
							if (DaysTilExpire < 20) {
								extraMsgs += string.Format("A {0} license expires in {1} days, on {2}. ", ProductName, DaysTilExpire.ToString(), summary.Expiration.ToShortDateString()) + Environment.NewLine;
							} else {
								extraMsgs += string.Format("A {0} license expires on {1}. ", ProductName, summary.Expiration.ToShortDateString()) + Environment.NewLine;
							}
						}
						// Same check and messages for trial licenses, judged by trial counts and
						// the same expiration date.
						if ((summary.TrialServers + summary.TrialWrksta) > 0 && summary.Expiration != MELRADEXBase.DateZero && summary.Expiration != MELRADEXBase.DBDateZero && summary.Expiration < MELRADEXBase.DBDateSafeMax) {
							ExpireColumn.IsVisible = true;
							item.DisplayAlertIcon = true;
							DaysTilExpire = (summary.Expiration - DateTime.Today).Days;
							if (DaysTilExpire < 20) {
								extraMsgs += string.Format("A {0} trial license expires in {1} days, on {2}. ", ProductName, DaysTilExpire.ToString(), summary.Expiration.ToShortDateString()) + Environment.NewLine;
							} else {
								extraMsgs += string.Format("A {0} trial license expires on {1}. ", ProductName, summary.Expiration.ToShortDateString()) + Environment.NewLine;
							}
						}
					}
					if (item != null) m_Licenses.Add(item);

					if (cMELRADEX.cMELRADEXLog.LogIsActive) {
						cMELRADEX.cMELRADEXLog.InsertMsg("Product=" + prodId.ToString() + " " + summary.ToString());
					}
				}  // foreach licPair

				// Display messages
				txtMsgs.Text = LicMsgs;
				// Extra warnings go after the caller's messages on a new line.
				if ((extraMsgs ?? string.Empty).Length > 0) {
					txtMsgs.Text += Environment.NewLine + extraMsgs;
				}


				// Show activation information.
				int NumActivated = 0;
				int NumNeedActivation = 0;
				int NumDeactivated = 0;
				// Only products in licensedProducts are summed; rider products such as SqlDir are
				// not counted separately.
				foreach (var prodId in licensedProducts) {
					int NumNeedActivationOne = 0;
					int NumDeactivatedOne = 0;
					int NumActivatedOne = CalcNumActivated(prodId, ref NumNeedActivationOne, ref NumDeactivatedOne);
					NumActivated = NumActivated + NumActivatedOne;
					NumNeedActivation = NumNeedActivation + NumNeedActivationOne;
					NumDeactivated = NumDeactivated + NumDeactivatedOne;
				}
				// The deactivated count appears only when above zero.
				txtActivations.Text = string.Format("{0:n0} Licenses Activated", NumActivated) +
					(NumDeactivated > 0 ? string.Format(", {0:n0} Licenses Deactivated", NumDeactivated) : "") + "\r\n" +
					string.Format("{0:n0} Activations Needed", NumNeedActivation);
			} catch (Exception exc) {
				Globals.g_WPFThemes.DebugNotify(exc, this);
			} finally {
				cMELRADEX.MELRADEXExit(trcLvl);
			}
		} // end of LoadLicenseDisplay()


		#region EventHandlers

		/// <summary>
		/// Applies the theme and splits the long column headers over several lines.
		/// </summary>
		private void LicenseForm_Loaded(object sender, RoutedEventArgs e)
		{
			Globals.g_WPFThemes.SetWindowToTheme(this);
			Globals.g_WPFThemes.SetRadGridviewTheme(rgvLicenses);
			Globals.g_WPFThemes.SetPanelToTheme(panelPage, null, null, null);
			rgvLicenses.Columns["Servers"].Header = "Server\r\nLicenses";
			rgvLicenses.Columns["TrialServers"].Header = "Trial\r\nLicenses";
			rgvLicenses.Columns["UsedServers"].Header = "Used\r\nServer\r\nLicenses";
			rgvLicenses.Columns["WorkStations"].Header = "Workstation\r\nLicenses";
			rgvLicenses.Columns["TrialWorkStations"].Header = "Trial\r\nWorkstations";
			rgvLicenses.Columns["UsedWorkStations"].Header = "Used\r\nWorkstations";
		} // end of LicenseForm_Loaded()


		/// <summary>Handle LicenseForm_SizeChanged events</summary>
		private void LicenseForm_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Keeps the window on screen after each resize.
			WPFScreen.FitOntoScreen(this, e);
		} // end of LicenseForm_SizeChanged()


		/// <summary>
		/// Opens the server analysis window owned by this form; errors are reported and not
		/// rethrown.
		/// </summary>
		private void btnServers_Click(object sender, RoutedEventArgs e)
		{
			int trcLvl = 0;
			try {   // Method trace
				trcLvl = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Low);

				var wnd = new ServerAnalysisWindow() { Owner = this };
				wnd.DisplayMachines();
			} catch (Exception exc) {
				Globals.g_WPFThemes.DebugNotify(exc, this);
			}
			cMELRADEX.MELRADEXExit(trcLvl);
		} // end of btnServers_Click

		
		/// <summary>
		/// Opens the root analysis window owned by this form, with the same error handling.
		/// </summary>
		private void btnRoots_Click(object sender, RoutedEventArgs e)
		{
			int trcLvl = 0;
			try {   // Method trace
				trcLvl = cMELRADEX.MELRADEXEnter(ModuleName + "." + MethodBase.GetCurrentMethod().Name, MELRADEXBase.EnterExitTraceLevels.Low);

				var wnd = new RootAnalysisWindow() { Owner = this };
				wnd.DisplayRoots();
			} catch (Exception exc) {
				Globals.g_WPFThemes.DebugNotify(exc, this);
			}
			cMELRADEX.MELRADEXExit(trcLvl);
		} // end of btnRoots_Click


		#endregion Event Handlers


		#region PrivateMethods

		/// <summary>
		/// Classifies each active machine of one product: a primary-license machine that is no
		/// longer licensed counts as deactivated. Among machines with a server or workstation
		/// count, a primary-license machine with an activation id counts as activated. A temporary,
		/// non-trial machine needs activation unless it is a workstation with auto-activate.
		/// Returns activated, sets the two ref counts, and rethrows errors to the caller.
		/// </summary>
		internal int CalcNumActivated(ProductIds ProdId, ref int NumNeedActivation, ref int NumDeactivated)
		{
			int NumActivated=0;
			int trcLvl = 0;
			NumActivated = 0;
			// The ref counts are zeroed so the caller receives counts for this product only.
			NumNeedActivation = 0;
			NumDeactivated = 0;
			try {
				trcLvl = cMELRADEX.MELRADEXEnter(ModuleName + ".NumActivated", MELRADEXBase.EnterExitTraceLevels.Low);

				SPI_LicenseSummary sum = Globals.g_cMELRADEXLicense.LicenseSummary(ProdId);
				if (sum.ActiveMachines != null) {
					foreach (var amKeyPair in sum.ActiveMachines) {
						SPI_ActiveMachine activeInfo = amKeyPair.Value;
						if (activeInfo.FromPrimaryLicense && !activeInfo.IsLicensed ) {
							NumDeactivated = NumDeactivated + 1;
						} else if (activeInfo.ServerCount > 0 || activeInfo.WorkstationCount > 0) {
							if (activeInfo.FromPrimaryLicense) {
								if (activeInfo.ActivationId != Guid.Empty) {
									NumActivated = NumActivated + 1;
								}
							} else if (activeInfo.FromTempLicense && (activeInfo.Flags & Activations_Flags.spaTempLicense) != 0 && (activeInfo.Flags & Activations_Flags.spaTrialLicense) == 0) {
								if (activeInfo.WorkstationCount == 0 || (activeInfo.Flags & Activations_Flags.spaAutoActivate) == 0) {
									NumNeedActivation = NumNeedActivation + 1;
								}
							}
						}
					}
				}
			} catch (Exception exc) {
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(exc);
				throw;
			} finally {
				cMELRADEX.MELRADEXExit(trcLvl);
			}
			return NumActivated;
		} // end of CalcActivated

		#endregion PrivateMethods


		/// <summary>Subscribe to the screen events that we care about</summary>
		private void SubscribeToEvents()
		{
			// Returns early on a second call; see EventsSubscribed.
			if (EventsSubscribed)
				return;
			EventsSubscribed = true;

			Loaded += LicenseForm_Loaded;
			SizeChanged += LicenseForm_SizeChanged;

			btnServers.Click += btnServers_Click;
			btnRoots.Click += btnRoots_Click;
		} // end of SubscribeToEvents()

	} // end of LicenseForm class
} // end of RenveRix namespace
