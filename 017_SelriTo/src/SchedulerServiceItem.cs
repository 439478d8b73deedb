/*
 * Bindable list entry for one service connection, pairing a ComServiceItem with its ServiceConfig.
 * StatusMessage and StatusIconFill are recomputed on every read from the service's configuration
 * flags and connection state, together with the Licensed, ConfiguredOnServer, JobStartsArePending
 * and SchedulerRunning values held here. The setters raise PropertyChanged for the derived values
 * they affect. Changes inside ComService raise nothing through this item, so callers use
 * ConnectionStatusChanged to refresh the bindings. Items sort by display name.
 */
using System;
using System.ComponentModel;
using System.ServiceModel;
using System.Windows.Media;
using Telerik.Windows;
using LandaRia;
using ElvaVo;
using ValriRiaLib;
using static SelriTo.ClientConfigGlobals;

namespace SelriTo
{
    public class SchedulerServiceItem : IComparable<SchedulerServiceItem>, System.ComponentModel.INotifyPropertyChanged
    {
        private bool _Licensed;
        private bool _ConfiguredOnServer;
        private SPIComServiceSetLib.ComServiceItem _ComService;
        private bool _IsSelected;
        private bool _JobStartsArePending;

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(name));
        }

        /// <summary>
        /// Call after the underlying connection state changes; otherwise bound status text, icon
        /// and tooltip refresh only when one of the setters runs.
        /// </summary>
        public void ConnectionStatusChanged()
        {
            // update status message fields
            OnPropertyChanged("StatusMessage");
            OnPropertyChanged("StatusIconFill");
            OnPropertyChanged("ToolTipMessage");
        }

        // Primary Properties

        public bool ReportedAsConnected { get; set; }

        public bool ReportedAsError { get; set; }

        public bool Licensed
        {
            get
            {
                return _Licensed;
            }
            set
            {
                if (value != _Licensed)
                {
                    _Licensed = value;
                    // Outside the MELRADEXWinMFTError program, or for the two listed product ids,
                    // the licence also sets the configured flag. This writes the field, so only
                    // the StatusMessage and StatusIconFill notifications below report it.
                    if (MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId != MELRADEXBase.MELRADEXProgramIds.MELRADEXWinMFTError || ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureSyncWinMFT2 || ClientConfigGlobals.ServiceSet.clsValriRia.ProductId == MELRADEXBase.ProductIds.SureSyncWinMFT1)
                        _ConfiguredOnServer = value;
                    OnPropertyChanged("Licensed");
                    OnPropertyChanged("StatusMessage");
                    OnPropertyChanged("StatusIconFill");
                }
            }
        }

        public bool ConfiguredOnServer
        {
            get
            {
                // Always true outside the MELRADEXWinMFTError program, so only that program can
                // show the not-configured state.
                return _ConfiguredOnServer || MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId != MELRADEXBase.MELRADEXProgramIds.MELRADEXWinMFTError;
            }
            set
            {
                // The setter compares against the stored field, not the getter. Outside
                // MELRADEXWinMFTError it therefore still records the value and notifies, although
                // the getter keeps returning true.
                if (value != _ConfiguredOnServer)
                {
                    _ConfiguredOnServer = value;
                    OnPropertyChanged("ConfiguredOnServer");
                    OnPropertyChanged("StatusMessage");
                    OnPropertyChanged("StatusIconFill");
                }
            }
        }

        public SPIComServiceSetLib.ComServiceItem ComService
        {
            get
            {
                return _ComService;
            }
        }

        public string DisplayName
        {
            get
            {
                return _ComService.DisplayName();
            }
        }

        public bool IsSelected
        {
            get
            {
                return _IsSelected;
            }
            set
            {
                if (value != _IsSelected)
                {
                    _IsSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }

        public bool JobStartsArePending
        {
            get
            {
                return _JobStartsArePending;
            }
            set
            {
                // Only StatusMessage is raised, because the icon ignores pending job starts. No
                // notification carries this property's own name.
                if (value != _JobStartsArePending)
                {
                    _JobStartsArePending = value;
                    OnPropertyChanged("StatusMessage");
                }
            }
        }


        // Derived Properties

        public string StatusMessage
        {
            get
            {
                // Built from two parts. The prefix comes from the configuration flags, checked in
                // the order DeployLocallyConfigured, ErrorCheckFailover, ConfiguredLocal, then
                // AutoDiscovered, with at most one applied. The connection part follows. For
                // example, an auto-discovered, connected, opened, licensed and configured
                // scheduler gives message 5698 followed by 5699.
                string retval = default;

                retval = "";

                // auto-discovered does not have a port, it's all encrypted by certificate requiring no other connection info
                if ((ComService.ComputerConfig.ServiceConfigsFlags & MFTEnums.Server_ServiceConfigsFlags.DeployLocallyConfigured) != 0)
                {
                    retval += MELRADEXBaseSource.MELRADEX_Msg(6720);
                }
                else if ((ComService.ComputerConfig.ServiceConfigsFlags & MFTEnums.Server_ServiceConfigsFlags.ErrorCheckFailover) != 0)
                {
                    retval += MELRADEXBaseSource.MELRADEX_Msg(6721);
                }
                else if ((ComService.ComputerConfig.ServiceConfigsFlags & MFTEnums.Server_ServiceConfigsFlags.ConfiguredLocal) != 0)
                {
                    retval += MELRADEXBaseSource.MELRADEX_Msg(5727);
                }
                else if (ComService.AutoDiscovered)
                {
                    retval += MELRADEXBaseSource.MELRADEX_Msg(5698);
                }

                // A service that isn't connected gives 5701 whatever its scheduler state.
                // Connected but not Opened gives 6722. Only an Opened client with a scheduler
                // reaches the licensing checks; one without a scheduler gives 5728.
                if (ComService.StatusConnected)
                {
                    if (ComService.StatusClientState != CommunicationState.Opened)
                    {
                        retval += MELRADEXBaseSource.MELRADEX_Msg(6722);
                    }
                    else if (ComService.HasScheduler)
                    {
                        // Pending job starts win over licensing, so a pending unlicensed scheduler
                        // still shows 6723 and 6724.
                        if (JobStartsArePending)
                        {
                            retval += MELRADEXBaseSource.MELRADEX_Msg(6723) + MELRADEXBaseSource.MELRADEX_Msg(6724);
                        }
                        else if (Licensed)
                        {
                            retval += MELRADEXBaseSource.MELRADEX_Msg(5699);

                            // ConfiguredOnServer reads true outside the MELRADEXWinMFTError
                            // program, so 6725 can be added only inside it.
                            if (!ConfiguredOnServer)
                            {
                                retval += MELRADEXBaseSource.MELRADEX_Msg(6725);
                            }
                        }
                        else
                        {
                            retval += MELRADEXBaseSource.MELRADEX_Msg(6726);
                        }
                    }
                    else
                    {
                        retval += MELRADEXBaseSource.MELRADEX_Msg(5728);
                    }
                }
                else
                {
                    retval += MELRADEXBaseSource.MELRADEX_Msg(5701);
                }

                return retval;
            }
        }

        public string ToolTipMessage
        {
            get
            {
                return _ToolTipMessage;
            }
            set
            {
                // Every assignment, even of unchanged text, is logged and raises both
                // notifications.
                _ToolTipMessage = value;
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("ToolTipMessage=" + _ToolTipMessage, true, true);
                OnPropertyChanged("ToolTipMessage");
                OnPropertyChanged("StatusMessage");
            }
        }
        private string _ToolTipMessage;

        /// <summary>
        /// Read by StatusIconFill but raises no PropertyChanged, so after changing it call
        /// ConnectionStatusChanged to refresh the icon.
        /// </summary>
        public bool SchedulerRunning { get; set; }

        public System.Windows.Media.Brush StatusIconFill
        {
            get
            {
                // The icon looks only at StatusClientState, while StatusMessage checks
                // StatusConnected first. Green needs a scheduler that is licensed and configured,
                // and either running or outside the MELRADEXWinMFTError program.
                if (ComService.StatusClientState == System.ServiceModel.CommunicationState.Opened)
                {
                    // With an Opened client, no scheduler gives LightBlue, and a scheduler that
                    // misses any Green condition gives Yellow. Every other client state gives
                    // DarkRed.
                    if (ComService.HasScheduler)
                    {
                        if (Licensed && ConfiguredOnServer)
                        {
                            if (SchedulerRunning || MELRADEXBaseSource.cMELRADEX.MELRADEXProgramId != MELRADEXBase.MELRADEXProgramIds.MELRADEXWinMFTError)
                            {
                                return System.Windows.Media.Brushes.Green;
                            }
                        }
                        return System.Windows.Media.Brushes.Yellow;
                    }
                    else
                    {
                        return System.Windows.Media.Brushes.LightBlue;
                    }
                }
                else
                {
                    return System.Windows.Media.Brushes.DarkRed;
                }
            }
        }

        /// <summary>
        /// Both arguments are stored as given, and most derived members dereference ComService on
        /// every read.
        /// </summary>
        public SchedulerServiceItem(ValriRiaLib.ServiceConfig ServiceConfig, SPIComServiceSetLib.ComServiceItem ComService)
        {
            _ServiceConfig = ServiceConfig;
            _ComService = ComService;
        }


        private ValriRiaLib.ServiceConfig _ServiceConfig;
        public ValriRiaLib.ServiceConfig ServiceConfig { get { return _ServiceConfig; } }

        /// <summary>
        /// Appends a suffix chosen like StatusMessage's prefix, but with no ConfiguredLocal case.
        /// The fallback fills message 5704 with ServiceConfig.SourceDBName; MELRADEX_Msg returns
        /// that text raw because no inserts are passed.
        /// </summary>
        public override string ToString()
        {
            string retval = default;
            retval = ComService.DisplayName();

            if ((ComService.ComputerConfig.ServiceConfigsFlags & MFTEnums.Server_ServiceConfigsFlags.DeployLocallyConfigured) != 0)
            {
                retval += MELRADEXBaseSource.MELRADEX_Msg(6727);
            }
            else if ((ComService.ComputerConfig.ServiceConfigsFlags & MFTEnums.Server_ServiceConfigsFlags.ErrorCheckFailover) != 0)
            {
                retval += MELRADEXBaseSource.MELRADEX_Msg(6728);
            }
            else if (ComService.AutoDiscovered) // the computer name (MachineName) is hard coded as ...Auto so the connection string is empty
            {
                retval += MELRADEXBaseSource.MELRADEX_Msg(5703);
            }
            else
            {
                retval += string.Format(MELRADEXBaseSource.MELRADEX_Msg(5704), ServiceConfig.SourceDBName);
            }

            return retval;
        }

        // Next Connection Status DateTime
        public System.DateTime NextConnectionAttempt { get; set; } = LandaRia.MELRADEXBase.DBDateZero;

        /// <summary>
        /// Uses string.CompareTo on display names, which compares with the current culture; this
        /// sets the order that sorting by IComparable produces.
        /// </summary>
        public int CompareTo(SchedulerServiceItem other)
        {
            return DisplayName.CompareTo(other.DisplayName);
        }
    }
}
