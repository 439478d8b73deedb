/*
 * Describes one SQL Server instance for data-contract transfer and for binding to a UI through
 * INotifyPropertyChanged. Each setter normalizes its input, compares it with the stored value and
 * raises PropertyChanged only on a real change. Name, Server, Instance, DefaultDataPath and
 * DefaultLogPath are stored with spaces trimmed and null turned into an empty string. IsSelected
 * and IsExpanded carry no DataMember and are therefore not transferred. DisplayName and
 * ServerInstanceName are built from Server, Instance and Version each time they are read, and
 * DataBases is created empty on first access.
 */
using LandaRia;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Text;

namespace ZendaTec
{
    [DataContract(Namespace = "http://BravaDor.com/FileIOService")]
    public class SPISQLServer : INotifyPropertyChanged
    {
        #region Public Events

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion Public Events

        #region Public Methods

        /// <summary>
        /// An empty or null name raises nothing. Any exception from a handler is caught and
        /// dropped, so a failing subscriber never reaches the code that set the property.
        /// </summary>
        private void OnPropertyChanged(string propname)
        {
            try
            {
                if (String.IsNullOrEmpty(propname))
                {
                    return;
                }

                if (PropertyChanged != null)
                {
                    PropertyChanged(this, new PropertyChangedEventArgs(propname));
                }
            }
            catch (Exception)
            {
            }
        }

        public override string ToString()
        {
            StringBuilder returnText = new StringBuilder(512);

            returnText.AppendFormat("SPISQLServer: Name={0}", m_Name);
            returnText.AppendFormat(", Server={0}", m_Server);
            returnText.AppendFormat(", Instance={0}", m_Instance);
            returnText.AppendFormat(", Version={0}", m_Version);
            returnText.AppendFormat(", IsClustered={0}", IsClustered);
            returnText.AppendFormat(", IsLocal={0}", m_IsLocal);
            returnText.AppendFormat(", DefaultDataPath={0}", m_DefaultDataPath);
            returnText.AppendFormat(", DefaultLogPath={0}", m_DefaultLogPath);

            return returnText.ToString();
        }

        #endregion Public Methods


        #region Public Properties
        [DataMember(Order = 1)]
        public string Name
        {
            get
            {
                return m_Name;
            }

            set
            {
                // The comparison ignores case, so a change of case alone is neither stored nor
                // announced. With Name "SQL01", setting "sql01 " keeps "SQL01" and raises no
                // event. Trim(' ') removes spaces only, not tabs or newlines.
                if (String.Compare(m_Name, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    m_Name = (value ?? String.Empty).Trim(' ');
                    OnPropertyChanged(nameof(Name));
                }
            }
        }

        [DataMember(Order = 2)]
        public string Server
        {
            get
            {
                return m_Server;
            }

            set
            {
                if (String.Compare(m_Server, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    m_Server = (value ?? String.Empty).Trim(' ');
                    OnPropertyChanged(nameof(Server));
                }
            }
        }

        [DataMember(Order = 3)]
        public string Instance
        {
            get
            {
                return m_Instance;
            }

            set
            {
                if (String.Compare(m_Instance, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    m_Instance = (value ?? String.Empty).Trim(' ');
                    OnPropertyChanged("Instance");
                }
            }
        }

        [DataMember(Order = 4)]
        public bool IsClustered
        {
            get
            {
                return m_IsClustered;
            }

            set
            {
                if (m_IsClustered != value)
                {
                    m_IsClustered = value;
                    OnPropertyChanged("IsClustered");
                }
            }
        }

        [DataMember(Order = 5)]
        public string Version
        {
            get
            {
                return m_Version;
            }

            set
            {
                if (String.Compare(m_Version, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    // The comparison above uses the trimmed value, but Version stores the value
                    // exactly as passed, including null or surrounding spaces.
                    m_Version = value;
                    OnPropertyChanged("Version");
                }
            }
        }

        /// <summary>
        /// Marked required, so data-contract deserialization fails if the incoming data lacks this
        /// member.
        /// </summary>
        [DataMember(Order = 6, IsRequired = true)]
        public bool IsLocal
        {
            get
            {
                return m_IsLocal;
            }

            set
            {
                if (m_IsLocal != value)
                {
                    m_IsLocal = value;
                    OnPropertyChanged("IsLocal");
                }
            }
        }

        [DataMember(Order = 7)]
        public string DefaultDataPath
        {
            get
            {
                return m_DefaultDataPath;
            }
            set
            {
                if (String.Compare(m_DefaultDataPath, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    m_DefaultDataPath = (value ?? String.Empty).Trim(' ');
                    OnPropertyChanged("DefaultDataPath");
                }
            }
        }

        [DataMember(Order = 8)]
        public string DefaultLogPath
        {
            get
            {
                return m_DefaultLogPath;
            }
            set
            {
                if (String.Compare(m_DefaultLogPath, (value ?? String.Empty).Trim(' '), true) != 0)
                {
                    m_DefaultLogPath = (value ?? String.Empty).Trim(' ');
                    OnPropertyChanged("DefaultLogPath");
                }
            }
        }


        /// <summary>
        /// IsSelected and IsExpanded have no DataMember, so they hold UI state only and are not
        /// part of the transferred data.
        /// </summary>
        public bool IsSelected
        {
            get
            {
                return m_IsSelected;
            }
            set
            {
                if (value != m_IsSelected)
                {
                    m_IsSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }
        public bool IsExpanded
        {
            set
            {
                if (value != m_IsExpanded)
                {
                    m_IsExpanded = value;
                    OnPropertyChanged("IsExpanded");
                }
            }

            get
            {
                return m_IsExpanded;
            }
        }

        /// <summary>
        /// Server "DB01", Instance "INST1" and Version "15.0" give "DB01\INST1 (15.0)". With an
        /// empty Instance the backslash part is left out, giving "DB01 (15.0)".
        /// </summary>
        public string DisplayName
        {
            get
            {
                string returnValue = null;

                returnValue = Server;

                if (!String.IsNullOrEmpty(Instance))
                {
                    returnValue = returnValue + "\\" + Instance;
                }

                return returnValue + " (" + Version + ")";
            }
        }

        /// <summary>
        /// Same as DisplayName without the version: "DB01\INST1", or just "DB01" when Instance is
        /// empty.
        /// </summary>
        public string ServerInstanceName
        {
            get
            {
                string returnValue = null;

                returnValue = Server;

                if (!String.IsNullOrEmpty(Instance))
                {
                    returnValue = returnValue + "\\" + Instance;
                }

                return returnValue;
            }
        }

        /// <summary>
        /// Created on first read, so the getter never returns null; the collection is not a
        /// DataMember.
        /// </summary>
        public ObservableCollection<MELRADEXSqlDatabase> DataBases { get { return m_DataBases ?? (m_DataBases = new ObservableCollection<MELRADEXSqlDatabase>()); } }

        #endregion Public Properties

        #region Private Members

        private string m_Name;
        private string m_Server;
        private string m_Instance;
        private bool m_IsClustered;
        private string m_Version;
        /// <summary>
        /// Defaults to true for objects built in code; a deserialized object takes the value from
        /// the data, since the member is required.
        /// </summary>
        private bool m_IsLocal = true;
        private string m_DefaultDataPath;
        private string m_DefaultLogPath;
        private ObservableCollection<MELRADEXSqlDatabase> m_DataBases;
        private bool m_IsSelected;
        private bool m_IsExpanded;

        #endregion Private Members
    }
}
