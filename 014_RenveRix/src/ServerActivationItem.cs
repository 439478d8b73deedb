/*
 * Holds one server's product activation within one numbered database, as an object that raises
 * PropertyChanged so bound grid cells refresh. The ProductId and IsActivated setters also announce
 * the read-only properties computed from them: the product names and the activate/deactivate
 * permissions. AllowActivate combines the activation state, the Type text, FromPrimaryLicense and
 * bits of ActivationFlags. DatabaseNumber and ServerId identify the item, and RootAnalysisWindow
 * matches roots against this pair.
 */
using System;
using System.ComponentModel;
using static SPILicenseLib.SPILicense;
using static LandaRia.MELRADEXBase;
using static MELRADEXBaseSource;

namespace RenveRix
{
    #region ServerActivationItem class
    /// <summary>
    /// Holds info about an activation for a specific server.
    /// </summary>
    public class ServerActivationItem : INotifyPropertyChanged
    {
        #region Bit flags

        /// <summary>
        /// Values are distinct powers of two so they can be combined; for example, Activated |
        /// Unactivated is 5.
        /// </summary>
        [Flags]
        public enum ActivationDisplayOptions
        {
            Activated = 1,
            Deactivated = 2,
            Unactivated = 4,
        }
        #endregion

        #region Private variables
        private ProductIds m_ProductId = ProductIds.Unknown;
        private bool m_IsActivated = false;
        private string m_ComputerName = "";
        private string m_Status = "";
        private string m_Type = "";
        private string m_DaysRemaining = "";
        private string m_BytesRemaining = "";
        private string m_Key = "";

        #endregion

        #region Public variables

        public int DatabaseNumber { get; set; }
        public int ServerId { get; set; }

        /// <summary>
        /// True when not activated and Status is not exactly "Deactivated" (an ordinal,
        /// case-sensitive match). Example: IsActivated false with Status "" gives true; with Status
        /// "Deactivated" it gives false.
        /// </summary>
        public bool IsUnactivated { get { return !IsActivated && Status != "Deactivated"; } }

        public Activations_Flags ActivationFlags { get; set; }

        /// <summary>
        /// ProductShortName and ProductFullName are computed from m_ProductId, so the setter also
        /// announces both to keep bound text in step.
        /// </summary>
        public ProductIds ProductId
        {
            get { return m_ProductId; }
            set
            {
                m_ProductId = value;
                OnPropertyChanged("ProductId");
                OnPropertyChanged("ProductShortName");
                OnPropertyChanged("ProductFullName");
            }
        }
        public string ProductFullName { get { return cMELRADEX.MELRADEX_ProductNameAndVersionFromId(m_ProductId); } }
        public string ProductShortName { get { return cMELRADEX.MELRADEX_ProductNameFromId(m_ProductId); } }

        /// <summary>
        /// AllowActivate and AllowDeactivate both read IsActivated, so the setter announces them
        /// too.
        /// </summary>
        public bool IsActivated
        {
            get { return m_IsActivated; }
            set
            {
                m_IsActivated = value;
                OnPropertyChanged("IsActivated");
                OnPropertyChanged("AllowDeactivate");
                OnPropertyChanged("AllowActivate");
            }
        }

        private bool _RequestActivation = false;
        public bool RequestActivation
        {
            get
            {
                return _RequestActivation;
            }
            set
            {
                _RequestActivation = value;
                OnPropertyChanged("RequestActivation");
            }
        }
        private bool _RequestDectivation = false;
        public bool RequestDeactivation
        {
            get
            {
                return _RequestDectivation;
            }
            set
            {
                _RequestDectivation = value;
                OnPropertyChanged("RequestDeactivation");
            }
        }

        public bool AllowActivate
        {
            get
            {
                bool Result = false;
                // Example: IsActivated false, Type "Server" and the DemoOnly bit clear gives true.
                // Type "Unknown Type" gives true only when FromPrimaryLicense is set. A set
                // DemoOnly bit always gives false.
                Result = !IsActivated && (Type != "Unknown Type" || FromPrimaryLicense) && (((int)ActivationFlags) & (int)Activations_Flags.DemoOnly) == 0;

                // never allow activate for ssefvc or spfs workstation
                if (ProductId == ProductIds.SPIe2eVersionControl && Type == "Workstation" && (((int)ActivationFlags) & (int)Activations_Flags.CoreProductOnly) != 0)
                {
                    // Overrides the result above for one case: product SPIe2eVersionControl, Type
                    // exactly "Workstation" and the CoreProductOnly bit all present.
                    Result = false;
                }

                return Result;
            }
        }
        /// <summary>
        /// Mirrors IsActivated, so only an activated item can be deactivated.
        /// </summary>
        public bool AllowDeactivate { get { return IsActivated; } }
        public bool FromPrimaryLicense { get; set; }

        public string ComputerName
        {
            get { return m_ComputerName; }
            set
            {
                m_ComputerName = value;
                OnPropertyChanged("ComputerName");
            }
        }
        public string Status
        {
            get { return m_Status; }
            set
            {
                m_Status = value;
                OnPropertyChanged("Status");
            }
        }
        public string Type
        {
            get { return m_Type; }
            set
            {
                m_Type = value;
                OnPropertyChanged("Type");
            }
        }
        public string DaysRemaining
        {
            get { return m_DaysRemaining; }
            set
            {
                m_DaysRemaining = value;
                OnPropertyChanged("DaysRemaining");
            }
        }
        public string BytesRemaining
        {
            get { return m_BytesRemaining; }
            set
            {
                m_BytesRemaining = value;
                OnPropertyChanged("BytesRemaining");
            }
        }
        #endregion

        #region PropertyChanged event support

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// With no subscribers attached the call does nothing; otherwise it sends the property name
        /// as given.
        /// </summary>
        private void OnPropertyChanged(string propname)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propname));
            }
        }
        #endregion
    }
    #endregion 
}
