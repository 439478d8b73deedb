/*
 * Holds one grid row of the license window. LicenseForm fills it with already formatted strings.
 * Each setter stores the value and raises PropertyChanged with the property's name, even when the
 * value is unchanged, so bound grid cells refresh when LoadLicenseDisplay sets fields after the
 * row is created.
 */
using System.ComponentModel;
using ProductIds = LandaRia.MELRADEXBase.ProductIds;

namespace RenveRix
{
	public class LicenseItem : INotifyPropertyChanged
	{
		private ProductIds m_ProductId;
		private string m_ProductName;
		/// <summary>
		/// Starts empty so products with no shown expiration display a blank cell rather than null.
		/// </summary>
		private string m_Expiration = "";
		private string m_Servers;
		private string m_TrialServers;
		private string m_UsedServers;
		private string m_Workstations;
		private string m_TrialWorkStations;
		private string m_UsedWorkStations;
		private string m_UsedUndetermined;
		private string m_BytesLeft;
		private bool m_DisplayAlertIcon;


		/// <summary>
		/// Lets a row be traced back to its product; it is not formatted for display.
		/// </summary>
		public ProductIds ProductId {
			get { return m_ProductId; }
			set {
				m_ProductId = value;
				OnPropertyChanged("ProductId");
			}
		}

		public string ProductName {
			get { return m_ProductName; }
			set {
				m_ProductName = value;
				OnPropertyChanged("ProductName");
			}
		}

		public string Expiration {
			get { return m_Expiration; }
			set {
				m_Expiration = value;
				OnPropertyChanged("Expiration");
			}
		}

		public string Servers {
			get { return m_Servers; }
			set {
				m_Servers = value;
				OnPropertyChanged("Servers");
			}
		}

		public string TrialServers {
			get { return m_TrialServers; }
			set {
				m_TrialServers = value;
				OnPropertyChanged("TrialServers");
			}
		}

		public string UsedServers {
			get { return m_UsedServers; }
			set {
				m_UsedServers = value;
				OnPropertyChanged("UsedServers");
			}
		}

		/// <summary>
		/// The backing field is spelled m_Workstations, but the raised name must match the property
		/// name WorkStations used by the grid column.
		/// </summary>
		public string WorkStations {
			get { return m_Workstations; }
			set {
				m_Workstations = value;
				OnPropertyChanged("WorkStations");
			}
		}

		public string TrialWorkStations {
			get { return m_TrialWorkStations; }
			set {
				m_TrialWorkStations = value;
				OnPropertyChanged("TrialWorkStations");
			}
		}

		public string UsedWorkStations {
			get { return m_UsedWorkStations; }
			set {
				m_UsedWorkStations = value;
				OnPropertyChanged("UsedWorkStations");
			}
		}

		public string UsedUndetermined {
			get { return m_UsedUndetermined; }
			set {
				m_UsedUndetermined = value;
				OnPropertyChanged("UsedUndetermined");
			}
		}

		public string BytesLeft {
			get { return m_BytesLeft; }
			set {
				m_BytesLeft = value;
				OnPropertyChanged("BytesLeft");
			}
		}

		/// <summary>
		/// Set by LoadLicenseDisplay for overage or expiry, so the row can show an alert icon.
		/// </summary>
		public bool DisplayAlertIcon {
			get { return m_DisplayAlertIcon; }
			set {
				m_DisplayAlertIcon = value;
				OnPropertyChanged("DisplayAlertIcon");
			}
		}


		private void OnPropertyChanged(string propname)
		{
			// The null-conditional call skips raising when nothing is subscribed.
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propname));
		}
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

	} // end of class LicenseItem
}
