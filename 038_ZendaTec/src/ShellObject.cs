/*
 * Models one node of a shell namespace tree, both for a UI and as a data contract. Its names,
 * attributes, icon bytes and ID-list bytes are serialized, while the parent link, children and UI
 * states stay local. Path properties walk the ParentObject links up to the root. The selection,
 * expansion, check and rule-state setters raise PropertyChanged only on a real change.
 */
using System;  
using System.Collections.Generic;  
using System.Linq;  
using System.Text;
using System.Timers;
using System.ComponentModel;  
using System.Runtime.InteropServices;  
using System.Collections.ObjectModel;
using System.Runtime.Serialization;
using System.Security.Principal;
using System.Windows.Automation;
using Microsoft.Win32;
using VelvaTec;
using ElvaVo;
using LandaRia;

namespace ZendaTec
{
    /// <summary>  
    /// Model class for shell objects.  
    /// </summary>  
    [DataContract(Namespace = "http://BravaDor.com/FileIOService")]
	public class ShellObject : INotifyPropertyChanged
	{
		/// <summary>
		/// DescriptionId holds one of these values; IsFile is true only for SHDID_FS_FILE, so
		/// directories and drives count as non-files.
		/// </summary>
		public enum SHDID : int            /* for SHGetDataFromIDList */  
		{
			None = 0,
			SHDID_ROOT_REGITEM = 1,
			SHDID_FS_FILE = 2,
			SHDID_FS_DIRECTORY = 3,
			SHDID_FS_OTHER = 4,
			SHDID_COMPUTER_DRIVE35 = 5,
			SHDID_COMPUTER_DRIVE525 = 6,
			SHDID_COMPUTER_REMOVABLE = 7,
			SHDID_COMPUTER_FIXED = 8,
			SHDID_COMPUTER_NETDRIVE = 9,
			SHDID_COMPUTER_CDROM = 10,
			SHDID_COMPUTER_RAMDISK = 11,
			SHDID_COMPUTER_OTHER = 12,
			SHDID_NET_DOMAIN = 13,
			SHDID_NET_SERVER = 14,
			SHDID_NET_SHARE = 15,
			SHDID_NET_RESTOFNET = 16,
			SHDID_NET_OTHER = 17,
			SHDID_COMPUTER_IMAGING = 18,
			SHDID_COMPUTER_AUDIO = 19,
			SHDID_COMPUTER_SHAREDDOCS = 20,
			SHDID_MOBILE_DEVICE = 21
		}

		private ObservableCollection<object> m_Children;

		[DataMember(Order = 1)]
		public SHDID DescriptionId { get; set; }

		[DataMember(Order = 2)]
		public Guid Clsid { get; set; }

		[DataMember(Order = 3)]
		public string DisplayName { get; set; }

		[DataMember(Order = 4)]
		public string ParseName { get; set; }

		[DataMember(Order = 5)]
		public int Attributes { get; set; }

		[DataMember(Order = 6)]
		public byte[] ItemImage { get; set; }
		// The rule state as ToggleState numbers it (0 Off, 1 On, 2 Indeterminate): a member of that
		// WPF automation type keeps the class from loading where the type is missing (Mono), and the
		// agent sends ShellObjects from there.
		private int m_ObjectRuleState;

		[DataMember(Order = 7)]
		public byte[] PidlBytes
		{
			get { return m_PidlBytes; }
			set { m_PidlBytes = value; }
		}
		private byte[] m_PidlBytes = null;
		/// <summary>
		/// Caches the ID list that PidlFromDesktop builds; once built, it stays until the
		/// PidlFromDesktop setter replaces it.
		/// </summary>
		private byte[] m_PidlPathFromDesktop = null;

		/// <summary>
		/// Not serialized, so a deserialized node has no parent and its path properties treat it as
		/// a root.
		/// </summary>
		public ShellObject ParentObject { get; set; }
		public bool NotFromShell { get; set; }					// true = this is not an IShellFolder object
		public int ServerIdx { get; set; }						// Server this object came from
		public bool Sort { get; set; }

		public delegate void EnumerateShellInBackgroundDelegate(int ServerIdx, string PathToEnumerate, ObservableCollection<ShellObject> ObjectCollection);

		public event PropertyChangedEventHandler PropertyChanged;

		private bool m_IsSelected = false;	// Used for the Multi-Select UI operation
		public bool IsSelected
		{
			get { return m_IsSelected; }
			set
			{
				if (value != m_IsSelected)
				{
					m_IsSelected = value;
					OnPropertyChanged("IsSelected");
				}
			}
		}

		private bool m_IsExpanded = false;
		/// <summary>  
		/// Gets/sets whether the shell object is expanded in the UI.  
		/// </summary>  
		public bool IsExpanded
		{
			get { return m_IsExpanded; }
			set
			{
				if (value != m_IsExpanded)
				{
					m_IsExpanded = value;
					// Any change here, even a collapse, sets the parent to expanded, and the
					// parent's setter does the same for its own parent, so every ancestor ends up
					// expanded.
					if (this.ParentObject != null) { this.ParentObject.IsExpanded = true; }
					OnPropertyChanged("IsExpanded");
				}
			}
		}

		private Boolean? m_IsChecked = false;

		public Boolean? IsChecked
		{
			get { return m_IsChecked; }
			set
			{
				if (value != m_IsChecked)
				{
					m_IsChecked = value;
					OnPropertyChanged("IsChecked");
				}
			}
		}

		/// <summary>  
		/// Gets/sets the rule state.  
		/// </summary>  
		public int ObjectRuleState
		{
			get { return m_ObjectRuleState; }
			set
			{
				if (m_ObjectRuleState == value) { 
					return; 
				}
				m_ObjectRuleState = value;
				OnPropertyChanged("ObjectRuleState");
			}
		}

		public string FullPath
		{
			get
			{
				string csFull = null; ;
				csFull = "";
				// ParseName must be non-null. It is used as-is when it starts with two backslashes
				// or passes the drive-designator checks. Otherwise the parent's FullPath and a
				// backslash are put in front of it, so a parent "\\srv\share" with the name "Docs"
				// gives "\\srv\share\Docs". A root with neither form yields two backslashes.
				if (this.ParseName.StartsWith("\\\\") || (MELRADEXBase.Mid(this.ParseName, 2, 1) == ":" && MELRADEXBase.Left(this.ParseName, 1) != ":"
					&& MELRADEXBase.Mid(this.ParseName, 3, 1) != ":"))
				{
					// this is a unc path or drive designator in which case we just use the parse name
					csFull = this.ParseName;
				}
				else if (this.ParentObject != null)
				{
					csFull = ParentObject.FullPath + "\\" + this.ParseName;
				}
				else
				{
					csFull = "\\\\";
				}
				return (string)csFull;
			}
		}

		public string ParsePathFromRoot
		{
			get
			{
				ShellObject oRoot = this;
				ShellObject oParent = this.ParentObject;
				while (oParent != null)
				{
					oRoot = oParent;
					oParent = oParent.ParentObject;
				}
				// Strips as many leading characters as the topmost ancestor's ParseName has. For
				// example, root "C:" and ParseName "C:\Data\x" give "\Data\x". The root itself
				// yields an empty string, and a ParseName shorter than the root's throws
				// ArgumentOutOfRangeException.
				return this.ParseName.Substring(oRoot.ParseName.Length);
			}
		}

		public string FullDisplayPath(bool OmitRoot = false)
		{
			string csFull = null;
			csFull = "";
			if (this.ParentObject != null)
			{
				// With OmitRoot set, the root contributes an empty string, so root "Network",
				// child "Srv" and item "Share" give "Network\Srv\Share" or "\Srv\Share".
				csFull = ParentObject.FullDisplayPath(OmitRoot) + "\\" + this.DisplayName;
			}
			else if (!OmitRoot)
			{
				csFull = this.DisplayName;
			}
			return (string)csFull;
		}

		// Used for inserting into ScopeKeys
		public string SearchPath(bool OmitRoot = false)
		{
			string csFull = null;
			csFull = "";
			if (this.ParentObject != null)
			{
				// The same walk as FullDisplayPath but joined with '|', giving
				// "Network|Srv|Share", or "|Srv|Share" with OmitRoot set.
				csFull = ParentObject.SearchPath(OmitRoot) + "|" + this.DisplayName;
			}
			else if (!OmitRoot)
			{
				csFull = this.DisplayName;
			}
			return (string)csFull;
		}

		public string FullParsingPath
		{
			get
			{
				string csFull = null;
				csFull = "";
				if (this.ParentObject != null)
				{
					// Unlike FullPath, this never treats a ParseName as absolute; every level is
					// appended under its parent.
					csFull = ParentObject.FullParsingPath + "\\" + this.ParseName;
				}
				else
				{
					csFull = this.ParseName;
				}
				return (string)csFull;
			}
		}

		public byte[] PidlFromDesktop
		{
			get
			{
				if (m_PidlPathFromDesktop == null)
				{
					// For large amounts of data Concat can be much more expensive than a direct byte copy
					if (this.ParentObject != null)
					{
						int ParentPidlLength = 0 ;
						if (this.ParentObject.PidlFromDesktop != null)
						{
							ParentPidlLength = this.ParentObject.PidlFromDesktop.Length;
						}
						// Built lazily as the parent's cached list followed by this node's
						// PidlBytes. A 10-byte parent list and 6 PidlBytes give a 16-byte array.
						// With a parent, PidlBytes must be non-null; a root with null PidlBytes
						// returns null.
						m_PidlPathFromDesktop = new byte[ParentPidlLength + this.PidlBytes.Length];
						if (ParentPidlLength != 0) { this.ParentObject.PidlFromDesktop.CopyTo(m_PidlPathFromDesktop, 0); }
						this.PidlBytes.CopyTo(m_PidlPathFromDesktop, ParentPidlLength);
					}
					else if (this.PidlBytes != null)
					{
						m_PidlPathFromDesktop = new byte[this.PidlBytes.Length];
						this.PidlBytes.CopyTo(m_PidlPathFromDesktop, 0);
					}
				}
				return m_PidlPathFromDesktop;
			}
			set
			{
				m_PidlPathFromDesktop = value;
			}
		}

		public ObservableCollection<object> Children
		{
			get
			{
				return m_Children;
			}
			set
			{
				// This setter raises PropertyChanged on every assignment, even when the same
				// collection is assigned again.
				m_Children = value;
				OnPropertyChanged("Children");
			}
		}

		public bool IsFile { get { return (this.DescriptionId == SHDID.SHDID_FS_FILE); } }

		public long MFTServerId { get; set; }
		public override string ToString()
		{
			StringBuilder sb = new(512);

			sb.AppendFormat("ShellObject: DescriptionId={0}", this.DescriptionId);
			sb.AppendFormat(", CLSID={0}", Clsid);
			sb.Append(Environment.NewLine);
			sb.AppendFormat("    DisplayName={0}", DisplayName);
			sb.AppendFormat(", ParseName={0}", ParseName);
			sb.AppendFormat(", Attributes={0:x}", Attributes);
			sb.AppendFormat(", NotFromShell={0}", NotFromShell);
			sb.Append(Environment.NewLine);
			sb.AppendFormat("    ServerIdx={0}", ServerIdx);
			sb.AppendFormat(", MFTServerId={0:n0}", MFTServerId);
			sb.AppendFormat(", Sort={0}", Sort);
			return sb.ToString();
		}

		/// <summary>  
		/// Called when a property of this object changes.  
		/// </summary>  
		/// <param name="propname">The name of the property that changed.</param>  
		private void OnPropertyChanged(string propname)
		{
			// Null or empty names are ignored, and any exception thrown by a handler is swallowed,
			// so it never reaches the setter that raised the event.
			try
			{
				if (string.IsNullOrEmpty(propname))
				{
					return;
				}
				if (PropertyChanged != null)
				{
					PropertyChanged(this, new PropertyChangedEventArgs(propname));
				}
			}
			catch (System.Exception)
			{
			}
		}
	}
}
