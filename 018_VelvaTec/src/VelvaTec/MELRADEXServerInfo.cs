/*
 * Collects facts about a Windows server or workstation and provides a few related network and
 * token operations. Setting ServerName drives the main path. It normalizes the name to a \\ form,
 * then asks the WNet resource APIs for the resource, its parent (used as the domain) and its
 * provider, and queries that provider's network information. It then calls GetServerInfoNT for the
 * NetServerGetInfo level 101 data and the machine account's SID, leaving the results in a fresh
 * ServerInfo and the last Win32 code in m_LastError. IsNt reads that ServerInfo, so CloseOpenFile
 * sets ServerName itself before relying on it. EnablePrivileges turns on token privileges one at a
 * time through EnablePrivilege, and Connect and Disconnect add and cancel network connections.
 * RDCVersion caches the Remote Differential Compression version in static fields shared by every
 * instance.
 */
using ElvaVo;
using SPIStdBaseWLib;
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;
using System.Text;
using System.Security.Principal;
using LandaRia;
using System.Threading;

namespace VelvaTec
{
	/// <summary>
	/// Gets information about the server and resources used to extend security
	/// </summary>
	public class MELRADEXServerInfo
	{

        /// <summary>
        /// Prefix for the trace names passed to MELRADEXEnter, for example
        /// "MELRADEXServerInfo.Connect".
        /// </summary>
        private const string ModuleName = "MELRADEXServerInfo";

		/// <summary>
		/// Value written to TOKEN_PRIVILEGES.Attributes by EnablePrivilege so that
		/// AdjustTokenPrivileges turns the privilege on rather than off.
		/// </summary>
		private const int SE_PRIVILEGE_ENABLED = 0x00000002;
		/// <summary>
		/// Win32 code 50. On non-Windows hosts this is the code that shows up in m_LastError,
		/// ServerInfo.ErrorCode and the log.
		/// </summary>
		private const int ERROR_NOT_SUPPORTED = 50;

		// Only Windows has the network, server and account APIs read here: elsewhere (SPIBaseW.IsWindows)
		// each of them answers ERROR_NOT_SUPPORTED, and GetServerInfoNT's fallback reads the OS facts from .NET.

		private int m_LastError;
		/// <summary>
		/// Replaced by a new ServerInfo on every ServerName set, so nothing carries over from an
		/// earlier server. It is null until the first set, which IsNt checks.
		/// </summary>
		private ServerInfo m_SvrInfo;

		[DllImport("Netapi32.dll", EntryPoint = "NetUseDel", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern int NetUseDel(string UncServerName, string UseName, int ForceCond);

		/// <summary>
		/// ServerName passes the provider name found by WNetGetResourceParent. That name is still
		/// empty when the parent lookup failed or was skipped.
		/// </summary>
		[DllImport("mpr.dll", EntryPoint = "WNetGetNetworkInformation", CharSet = CharSet.Auto, SetLastError = true)]
		public static extern int WNetGetNetworkInformation([MarshalAs(UnmanagedType.LPTStr)] string lpProvider, ref NETINFOSTRUCT NetInfoStruct);

		///<summary>
		///The structure used when the Win32 function WNetGetNetworkInformation is called
		///</summary>
		[StructLayout(LayoutKind.Sequential, Pack=4)]
		public struct NETINFOSTRUCT
		{
			///<summary>Size of this structure</summary>
			public int cbStructure;
			///<summary>Provider version number</summary>
			public int dwProviderVersion;
			///<summary>Bit mask of provider capabilities</summary>
			public int dwStatus;
			///<summary>Reserved; do not use</summary>
			public int dwCharacteristics;
			///<summary>Reserved; do not use.</summary>
			public int dwHandle;
			///<summary>Network provider type</summary>
			public Int16 wNetType;
			///<summary>Reserved; do not use</summary>
			public int dwPrinters;
			///<summary>Reserved; do not use</summary>
			public int dwDrives;

			/// <summary>
			///   Provide a string representation of the structure
			/// </summary>
			public override string ToString()
			{
				// Puts every field on one line. ServerName logs this after a failed
				// WNetGetNetworkInformation call so the structure's state at the time of the
				// failure can be inspected.
				StringBuilder sb = new StringBuilder(1024);
				sb.AppendFormat("NETINFOSTRUCT cbStructure={0}", this.cbStructure);
				sb.AppendFormat(", dwProviderVersion={0}", this.dwProviderVersion);
				sb.AppendFormat(", dwStatus={0}", this.dwStatus);
				sb.AppendFormat(", dwCharacteristics={0}", this.dwCharacteristics);
				sb.AppendFormat(", dwHandle={0}", this.dwHandle);
				sb.AppendFormat(", wNetType={0}", this.wNetType);
				sb.AppendFormat(", dwPrinters={0}", this.dwPrinters);
				sb.AppendFormat(", dwDrives={0}", this.dwDrives);

				return sb.ToString();
			}
		}

		///<summary>
		///Returns the last error that occurred. Only use if the properties are unable
		///to track the error
		///</summary>
		public int ErrorCode
		{
			get
			{
				// Overwritten by ServerName, GetServerInfoNT, CloseOpenFile, Connect and
				// Disconnect, so it reflects only the most recent of those calls.
				return m_LastError;
			}
		}

		public ServerInfo ServerInfo
		{
			get
			{
				// Null until ServerName has been set at least once.
				return m_SvrInfo;
			}
		}

		///<summary>
		///Specifies the server or workstation for which the information applies
		///</summary>
		///<remarks>
		///<para>
		/// This can be set to Nothing to indicate the local computer
		///</para>
		///<para>
		/// When setting this property the server information is collected and stored
		/// in ServerInfo.
		///</para>
		///<para>
		/// A value of zero is stored in ErrorCode when there is no error, otherwise a
		/// Win32 API error code is stored
		///</para>
		///</remarks>
		public string ServerName
		{
			get
			{
				return m_ServerName;
			}
			set
			{
				// np describes the remote name to look up. npParent receives the resolved resource
				// from the first loop and is then handed to WNetGetResourceParent in the second.
				WinAPIs.NETRESOURCE np = new WinAPIs.NETRESOURCE();
				WinAPIs.NETRESOURCE npParent = new WinAPIs.NETRESOURCE();
				int cbLengthOld = 0;
				int cbLength = 0;
				IntPtr pv = IntPtr.Zero;
				int Err = 0;
				NETINFOSTRUCT NetInfoStruct = new NETINFOSTRUCT();
				string DomainName = string.Empty;
				string Provider = string.Empty;
				int pid = 0;

				try
				{
					// The pid returned here must reach MELRADEXExit, which the finally block
					// guarantees on every path.
					pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".ServerName_Set", MELRADEXBase.EnterExitTraceLevels.Low);

					// The IsServer flag is set up front and cleared at the end only when
					// MELRADEXBase.IsServer is false. If an exception escapes, the flag stays set.
					m_SvrInfo = new ServerInfo();
					// Last error is cleared only on Windows, matching the IsWindows guards around
					// the later API calls.
					if (SPIBaseW.IsWindows) WinAPIs.SetLastError(0);
					m_LastError = 0;
					m_SvrInfo.Flags = ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_IsServer;


					// Null or empty means the local computer. Either way the name gets a leading
					// \\, so "FS01" becomes "\\FS01" and ServerInfo.ServerName is "FS01".
					if (string.IsNullOrEmpty(value))
					{
						m_ServerName = MachineName.LocalMachine.ComputerName;
					}
					else
					{
						m_ServerName = value;
					}
					if (m_ServerName.StartsWith(@"\\") == false)
					{
						m_ServerName = @"\\" + m_ServerName;
					}
					m_SvrInfo.ServerName = m_ServerName.Substring(2);	//Remove slashes

					// De we have a fully qualified name. So get the short name
					if ((m_ServerName ?? "").Length > 33)
					{
						int p;
						p = m_ServerName.IndexOf('.');
						if (p > 0)
						{
							m_SvrInfo.ServerName = m_ServerName.Substring(2, p - 2);
						}
					}


					// A disk-type NETRESOURCE with only the remote name set.
					// WNetGetResourceInformation writes the resolved NETRESOURCE and its strings
					// into the pv buffer.
					np.dwScope = 0;
					np.dwType = (int)WinAPIs.ResourceTypes.RESOURCETYPE_DISK;
					np.dwDisplayType = 0;
					np.dwUsage = 0;
					np.lpLocalName = null;
					np.lpComment = null;
					np.lpProvider = null;
					np.lpRemoteName = m_ServerName;

					// The first attempt uses 1024 bytes. On error 234 or 2123 the buffer is freed
					// and the loop allocates again using cbLength as the API left it.
					cbLength = 1024;
					bool blnErr = false;
					bool blnRetry = false;
					IntPtr MorePtr = IntPtr.Zero;
					do
					{
						blnRetry = false;
						pv = IOHelper.g_cBaseW.SPI_MemoryAllocate(cbLength);
                        Err = SPIBaseW.IsWindows ? WinAPIs.WNetGetResourceInformation(ref np, pv, ref cbLength, ref MorePtr) : ERROR_NOT_SUPPORTED;

                        if (Err == 0)
						{
							npParent = (WinAPIs.NETRESOURCE)Marshal.PtrToStructure(pv, typeof(WinAPIs.NETRESOURCE));
							// Inside a do-while, continue jumps straight to the condition.
							// blnRetry is false here, so the loop ends with npParent's remote name
							// empty and blnErr still false.
							if (String.IsNullOrEmpty(npParent.lpRemoteName))
							{
								continue;
							}
						}
						else
						{
							// Any error other than the two retry codes is recorded in m_LastError,
							// logged, and sets blnErr so the domain lookup is skipped. pv stays
							// allocated and is freed in the finally block.
							m_LastError = Err;
							if (m_LastError == 234 || m_LastError == 2123)
							{
								IOHelper.g_cBaseW.SPI_MemoryFree(ref pv);
								blnRetry = true;
							}
							else
							{
								if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
								{
									MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Error={0} from WNetGetResourceInformation for server={1}.", m_LastError, m_SvrInfo.ServerName), true, true);
								}
								blnErr = true;
							}
						}
					}
					while (blnRetry == true);



					// Get the Domain

					if (blnErr == false)
					{
						// Reuses pv and cbLength from the first loop. The parent's remote name and
						// provider become DomainName and Provider, and both stay empty if this
						// call fails.
						blnRetry = false;
						do
						{
							blnRetry = false;
							Err = WinAPIs.WNetGetResourceParent(ref npParent, pv, ref cbLength);
							if (Err == 0)
							{
								WinAPIs.NETRESOURCE npTmp = new WinAPIs.NETRESOURCE();
								npTmp = (WinAPIs.NETRESOURCE)Marshal.PtrToStructure(pv, typeof(WinAPIs.NETRESOURCE));

								if (!string.IsNullOrEmpty(npTmp.lpRemoteName))
								{
									DomainName = npTmp.lpRemoteName;
								}
								if (!string.IsNullOrEmpty(npTmp.lpProvider))
								{
									Provider = npTmp.lpProvider;
								}
							}
							else
							{
								// Every failure is logged, including the ones that lead to a
								// retry. Only codes 234 and 2123 get a new buffer and another
								// attempt.
								m_LastError = Err;
								IOHelper.g_cBaseW.SPI_MemoryFree(ref pv);
								if (Err == 234 || Err == 2123)
								{
									pv = IOHelper.g_cBaseW.SPI_MemoryAllocate(cbLength);
									blnRetry = true;
								}
								if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
								{
									MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Error={0} from WNetGetResourceParent for server={1}.", m_LastError, npParent.lpRemoteName), true, true);
								}
							}
						}
						while (blnRetry == true);
					}


					m_SvrInfo.DomainName = DomainName;
					m_SvrInfo.Provider = Provider;

					// Get the NetworkType and version number
					NetInfoStruct.cbStructure = Marshal.SizeOf(NetInfoStruct);
                    // 32 is also what Marshal.SizeOf gives with Pack=4. Five ints take 20 bytes,
                    // the Int16 is padded to 24, and two more ints reach 32.
                    NetInfoStruct.cbStructure = 32;
                    Err = SPIBaseW.IsWindows ? WNetGetNetworkInformation(Provider, ref NetInfoStruct) : ERROR_NOT_SUPPORTED;
					if (Err != 0)
					{
						// On failure both values are zeroed so the ServerInfo does not show data
						// from a failed call.
						m_SvrInfo.NetType = 0;
						m_SvrInfo.ProviderVersion = 0;

						if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
						{
							MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("WNetGetNetworkInformation Error={0}, ProviderNm={1}", Err, Provider) + Environment.NewLine +
								NetInfoStruct.ToString(), true, true);
						}
					}
					else
					{
						// wNetType moves into the high 16 bits, so a wNetType of 0x0002 gives a
						// NetType of 0x00020000.
						m_SvrInfo.NetType = NetInfoStruct.wNetType << 16;
						m_SvrInfo.ProviderVersion = NetInfoStruct.dwProviderVersion;	// Version of the redirector that is controling the network
					}


					// Failures from the WNet calls above are dropped here. The final ErrorCode
					// comes from GetServerInfoNT.
					m_LastError = 0;
					// The bool result is not used. The outcome shows only in m_LastError and the
					// ServerInfo fields it fills.
					GetServerInfoNT();
					if (MELRADEXBase.IsServer == false)
					{
						// Turn off scanning since we are not a server
						m_SvrInfo.Flags &= (~ServerInfo.MELRADEXServerInfoFlags.MELRADEX_Server_Info_Flag_IsServer);
					}
				}
				catch (Exception ex)
				{
					// The exception is attached to the diagnostics and rethrown. The finally block
					// still records ErrorCode, logs the summary and frees pv.
					MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
					throw;
				}
				finally
				{
					// Copies the code onto the ServerInfo so the error travels with the result it
					// describes.
					m_SvrInfo.ErrorCode = m_LastError;

					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Error={0}, Server={1}, Domain={2}, Comment={3}, Flags={4}",
							m_SvrInfo.ErrorCode, m_SvrInfo.ServerName, m_SvrInfo.DomainName, m_SvrInfo.Comment, m_SvrInfo.Flags.ToString()) + Environment.NewLine +
							string.Format("SV_Type={0}, Version={1}.{2}, NetType={3}",
							m_SvrInfo.SV_Type.ToString(), m_SvrInfo.VersionMajor, m_SvrInfo.VersionMinor, m_SvrInfo.NetType.ToString()) + Environment.NewLine +
							string.Format("SID={0}, PlatformID={1}, Provider={2}, ProviderVersion={3}.",
							m_SvrInfo.SID, m_SvrInfo.PlatformID, m_SvrInfo.Provider, m_SvrInfo.ProviderVersion), true, true);
					}

					// pv can still hold the buffer from either loop, depending on which step ended
					// the work.
					if (pv != IntPtr.Zero)
					{
						IOHelper.g_cBaseW.SPI_MemoryFree(ref pv);
					}
                    MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
				}
			}
		}

		///<summary>
		///Enables the requested privileges if the user has them
		///</summary>
		/// <param name="Privileges">A bit map of privileges that the caller desires on
		/// input and a bit map of privileges that the caller received on output</param>
		/// <param name="ServerName">The name of the server for which to enable the
		/// privileges</param>
		/// <returns>True if all privileges were enabled false if any were not</returns>
		/// <remarks>
		///<para>
		///Privileges can be enabled on the current workstation or the server specified
		///using ServerName. If no server is specified the default is the current
		///computer. Names of form IP, FQDN, and NetBIOS can be used.
		///</para>
		///<para>
		///Upon return Privileges contains a bit mask of those that are enabled. In order
		///for a privilege to be available it has to be enabled since only those enabled
		///are used to apply ACL processing.
		///</para>
		///</remarks>
		public bool EnablePrivileges(ref MELRADEXEnums.TokenPrivileges Privileges, string ServerName)
		{
			// The method returns true only when every requested privilege bit could be enabled.
			bool blnRet = false;
			int pid = 0;
			bool blnErr = false;

			blnRet = false;
			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".EnablePrivileges", MELRADEXBase.EnterExitTraceLevels.Low);

                // Each requested bit is tried in turn. A failure clears only that bit and sets
                // blnErr, and the remaining bits are still tried. For example, asking for Backup
                // and Restore when only Backup succeeds returns false with just the Backup bit
                // left. Bits not tested here pass through unchanged.
                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeAssignPrimaryTokenPrivilege) != 0)
                {
                    if (EnablePrivilege("SeAssignPrimaryTokenPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeAssignPrimaryTokenPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeAuditPrivilege) != 0)
                {
                    if (EnablePrivilege("SeAuditPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeAuditPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeBackupPrivilege) != 0)
                {
                    if (EnablePrivilege("SeBackupPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeBackupPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeChangeNotifyPrivilege) != 0)
                {
                    if (EnablePrivilege("SeChangeNotifyPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeChangeNotifyPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeCreatePagefilePrivilege) != 0)
                {
                    if (EnablePrivilege("SeCreatePagefilePrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeCreatePagefilePrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeCreatePermanentPrivilege) != 0)
                {
                    if (EnablePrivilege("SeCreatePermanentPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeCreatePermanentPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeCreateTokenPrivilege) != 0)
                {
                    if (EnablePrivilege("SeCreateTokenPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeCreateTokenPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeDebugPrivilege) != 0)
                {
                    if (EnablePrivilege("SeDebugPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeDebugPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeIncreaseBasePriorityPrivilege) != 0)
                {
                    if (EnablePrivilege("SeIncreaseBasePriorityPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeIncreaseBasePriorityPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeIncreaseQuotaPrivilege) != 0)
                {
                    if (EnablePrivilege("SeIncreaseQuotaPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeIncreaseQuotaPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeLoadDriverPrivilege) != 0)
                {
                    if (EnablePrivilege("SeLoadDriverPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeLoadDriverPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeLockMemoryPrivilege) != 0)
                {
                    if (EnablePrivilege("SeLockMemoryPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeLockMemoryPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeMachineAccountPrivilege) != 0)
                {
                    if (EnablePrivilege("SeMachineAccountPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeMachineAccountPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeProfileSingleProcessPrivilege) != 0)
                {
                    if (EnablePrivilege("SeProfileSingleProcessPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeProfileSingleProcessPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeRemoteShutdownPrivilege) != 0)
                {
                    if (EnablePrivilege("SeRemoteShutdownPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeRemoteShutdownPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeRestorePrivilege) != 0)
                {
                    if (EnablePrivilege("SeRestorePrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeRestorePrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeSecurityPrivilege) != 0)
                {
                    if (EnablePrivilege("SeSecurityPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeSecurityPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeShutdownPrivilege) != 0)
                {
                    if (EnablePrivilege("SeShutdownPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeShutdownPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeSystemEnvironmentPrivilege) != 0)
                {
                    if (EnablePrivilege("SeSystemEnvironmentPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeSystemEnvironmentPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeSystemProfilePrivilege) != 0)
                {
                    if (EnablePrivilege("SeSystemProfilePrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeSystemProfilePrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeSystemtimePrivilege) != 0)
                {
                    if (EnablePrivilege("SeSystemtimePrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeSystemtimePrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeTakeOwnershipPrivilege) != 0)
                {
                    if (EnablePrivilege("SeTakeOwnershipPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeTakeOwnershipPrivilege;
                        blnErr = true;
                    }
                }

                if ((Privileges & MELRADEXEnums.TokenPrivileges.SeUnsolicitedInputPrivilege) != 0)
                {
                    if (EnablePrivilege("SeUnsolicitedInputPrivilege", ServerName) == false)
                    {
                        Privileges &= ~MELRADEXEnums.TokenPrivileges.SeUnsolicitedInputPrivilege;
                        blnErr = true;
                    }
                }

            }
			catch (Exception ex)
			{
				blnErr = true;
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
				// blnRet is the inverse of blnErr. A request with no known bits set returns true
				// with Privileges unchanged.
				blnRet = !blnErr == true;
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}

			return blnRet;
		}

		/// <summary>
		/// Enables one privilege, by name, on the thread token if the thread has one, otherwise on
		/// the process token. The MELRADEXException objects below are created but not thrown, so
		/// each API failure comes back as false.
		/// </summary>
		private bool EnablePrivilege(string PrivilegeName, string ServerName)
		{
			bool blnRet = false;
			int pid = 0;
			IntPtr hToken = IntPtr.Zero;
			WinAPIs.TOKEN_PRIVILEGES NewPriv = new WinAPIs.TOKEN_PRIVILEGES();
			int Err = 0;


			blnRet = false;

			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".EnablePrivilege", MELRADEXBase.EnterExitTraceLevels.Low);
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Enabling privilege {0} on {1}", PrivilegeName, ServerName), true, true);
				}

                // The true argument opens the token with the process's own identity. Only error
                // 1008, the case the comment below describes, falls back to the process token; any
                // other error ends the attempt.
                if (WinAPIs.OpenThreadToken(WinAPIs.GetCurrentThread(), (int)WinAPIs.StandardAccessMask.TOKEN_ADJUST_PRIVILEGES | (int)WinAPIs.StandardAccessMask.TOKEN_QUERY, true, ref hToken) == false)
                {
                    Err = Marshal.GetLastWin32Error();
                    if (Err != 1008)	//Not the right error so return
                    {
                        // The error is passed as a negative number, so an Err of 5 is reported as
                        // -5 and an already negative value is kept.
                        new LandaRia.MELRADEXException(MELRADEXBaseSource.cMELRADEX, "Unable to enable privilege. Error on OpenThreadToken. ", Err < 0 ? Err : -Err);
                        goto TheExit;
                    }

                    // The thread is not impersonating but that is OK since we want to try to enable anyway
                    // We just need to use the tokne from the process
                    if (WinAPIs.OpenProcessToken(Process.GetCurrentProcess().Handle, (int)WinAPIs.StandardAccessMask.TOKEN_ADJUST_PRIVILEGES | (int)WinAPIs.StandardAccessMask.TOKEN_QUERY, ref hToken) == false)
                    {
                        Err = Marshal.GetLastWin32Error();
                        new LandaRia.MELRADEXException(MELRADEXBaseSource.cMELRADEX, "Unable to enable privilege. Error on OpenProcessToken. ", Err < 0 ? Err : -Err);
                        goto TheExit;
                    }
                }

				// Resolves the privilege name to its LUID as known on ServerName, where null means
				// the local system.
				if (WinAPIs.LookupPrivilegeValue(ServerName, PrivilegeName, ref NewPriv.TheLuid) == false)
				{
					Err = Marshal.GetLastWin32Error();
					new LandaRia.MELRADEXException(MELRADEXBaseSource.cMELRADEX, "Unable to enable privilege. Error on LookupPrivilegeValue. ", Err < 0 ? Err : -Err);
					goto TheExit;
				}

				NewPriv.PrivilegeCount = 1;
				NewPriv.Attributes = SE_PRIVILEGE_ENABLED;

				// AdjustTokenPrivileges can return success yet set last error when the token does
				// not hold the privilege. That is why last error is cleared first and read
				// afterwards instead of trusting the return value.
				WinAPIs.SetLastError(0);
				WinAPIs.AdjustTokenPrivileges(hToken, false, ref NewPriv, 0, IntPtr.Zero, IntPtr.Zero);
				Err = Marshal.GetLastWin32Error();
				if (Err != 0)
				{
					new LandaRia.MELRADEXException(MELRADEXBaseSource.cMELRADEX, "Unable to enable privilege. Error on AdjustTokenPrivileges. ", Err < 0 ? Err : -Err);
					goto TheExit;
				}
				blnRet = true;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
				// Close the handle...
				if (hToken != IntPtr.Zero)
				{
					// The goto paths leave the try block through this finally, so the token handle
					// is closed on every exit.
					WinAPIs.CloseHandle(hToken);
				}
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}


TheExit:

			return blnRet;
		}

		/// <summary>
		/// Forces a file closed on a Windows server or workstation
		/// </summary>
		public bool CloseOpenFile(MELRADEXForceClose ForceClosed)
		{
			bool blnRet = false;
			int pid = 0;
			MELRADEXPathInfo PathInfo = null;
            StringBuilder sbShortName = new StringBuilder(255);

			blnRet = false;
			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".CloseOpenFile", MELRADEXBase.EnterExitTraceLevels.Low);

				// Reset first, because ForceCloseOnWindows only adds to it and may run twice.
				ForceClosed.FilesClosed = 0;

				// The path is converted to UNC, and setting ServerName here refreshes m_SvrInfo
				// for the file's server, which IsNt reads on the next line.
				PathInfo = new MELRADEXPathInfo(IOHelper.g_cBaseW.SPI_UNCPath(ForceClosed.FilePath), false, false, 0, false, 0, "");
				ServerName = PathInfo.ServerName(false);

				// Both the target server, as judged by IsNt, and the local OS must be NT-family
				// before anything is closed.
				if (IsNt() == false || Environment.OSVersion.Platform != PlatformID.Win32NT)
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
					{
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg("Windows NT/2000 or lager is required to force a file closed for another user.",  true, true);
					}
					goto TheExit;
				}

				// After the long path is handled, the 8.3 short form is tried as well. When the
				// short form equals the long path no second pass is needed, and when
				// GetShortPathName returns 0 the first pass alone counts as success.
				if (ForceCloseOnWindows(ForceClosed, PathInfo) == true)
				{
					if (WinAPIs.GetShortPathName(PathInfo.FullPath, sbShortName, 255) > 0)
					{
						MELRADEXPathInfo DotDotDotPathinfo = new MELRADEXPathInfo(sbShortName.ToString(), false, false, 0, false, 0, "");
						if (string.Compare(DotDotDotPathinfo.FullPath, PathInfo.FullPath, true) == 0 || ForceCloseOnWindows(ForceClosed, DotDotDotPathinfo) == true)
						{
							blnRet = true;
						}
					}
					else
					{
						blnRet = true;
					}
				}

				goto TheExit;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
				// A failure with no recorded code is reported as ERROR_INVALID_HANDLE.
				// ForceClosed.ErrorCode receives m_LastError, which otherwise holds what the
				// ServerName set left there.
				if (blnRet == false && m_LastError == 0)
				{
					m_LastError = (int)WinAPIs.APIErrors.ERROR_INVALID_HANDLE;
				}
				ForceClosed.ErrorCode = m_LastError;
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}


		TheExit:

			return blnRet;
		}


		/// <summary>
		/// Lists the files open under the target file's directory on its server and closes each one
		/// whose name matches. It returns false on the first enumeration or close failure.
		/// </summary>
		private bool ForceCloseOnWindows(MELRADEXForceClose ForceClosed, MELRADEXPathInfo PathInfo)
		{
			bool blnRet = false;
			int pid = 0;
			string ShareName = null;
            System.IntPtr pBuf = System.IntPtr.Zero;
            int Err = 0;
            System.IntPtr MorePtr = System.IntPtr.Zero;
			int EntryCount = 0;
			int TotalEntries = 0;
            WinAPIs.FILE_INFO_3 FileInfo;


			blnRet = false;
			try
			{

				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".ForceCloseOnWindows", MELRADEXBase.EnterExitTraceLevels.Low);

				// For a local path the prefix is the drive plus the directory. For a UNC path,
				// NetShareGetInfo level 2 maps the share to its path on the server. The +3 skips
				// the two leading backslashes and the one after the server name, so "\\FS01\data"
				// yields the share name "data".
				ShareName = PathInfo.DriveOrShare(false) + PathInfo.Directory;
				if (PathInfo.IsUNC == true)
				{
					Err = WinAPIs.NetShareGetInfo(PathInfo.ServerName(true), PathInfo.DriveOrShare(false).Substring(PathInfo.ServerName(false).Length + 3), 2, ref pBuf);
					if (Err != 0)
					{
						goto TheExit;
					}

                    WinAPIs.SHARE_INFO_2 Info = (WinAPIs.SHARE_INFO_2)Marshal.PtrToStructure(pBuf, typeof(WinAPIs.SHARE_INFO_2));
                    ShareName = Info.shi2_path + PathInfo.Directory;
                }
                // The trailing backslash is removed so the prefix length matches the separator
                // check below. For example, "D:\Data\Reports\" becomes "D:\Data\Reports".
                ShareName = ShareName.TrimEnd('\\');

                // Level 3 entries, with -1 asking for all entries in one buffer. EntryCount tells
                // how many FILE_INFO_3 records follow MorePtr.
                Err = WinAPIs.NetFileEnum(PathInfo.ServerName(true), ShareName, null, 3, ref MorePtr, -1, ref EntryCount, ref TotalEntries, IntPtr.Zero);
                if (Err != 0)
				{
					goto TheExit;
				}

                IntPtr pCurPtr = MorePtr;

				for (int I = 1; I <= EntryCount; I++)
				{
                    FileInfo = (WinAPIs.FILE_INFO_3)Marshal.PtrToStructure(pCurPtr, typeof(WinAPIs.FILE_INFO_3));

					// If we match the share then check to see if there is a match
					if (FileInfo.fi3_pathname.Length > ShareName.Length)
					{
						if (string.Compare(FileInfo.fi3_pathname.Substring(ShareName.Length + 1), PathInfo.FileNameAndExt, true) == 0)
						{
							// Found a match so close the handle with NetFileClose
							Err = WinAPIs.NetFileClose(PathInfo.ServerName(false), FileInfo.fi3_id);
							// The first failed close ends the method with false, and FilesClosed
							// keeps the count reached so far.
							if (Err == 0)
							{
								ForceClosed.FilesClosed = ForceClosed.FilesClosed + 1;
							}
							else
							{
								goto TheExit;
							}
						}
					}

					// Steps to the next record in the array by the marshaled size of FILE_INFO_3.
					pCurPtr = (System.IntPtr)((long)pCurPtr + Marshal.SizeOf(FileInfo));

				}

				blnRet = true;

				goto TheExit;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
				// Err holds the result of the last API call made, which is 0 when every step
				// succeeded.
				ForceClosed.ErrorCode = Err;

                // Both buffers are allocated by the NetApi calls and must be released with
                // NetApiBufferFree.
                if (pBuf != System.IntPtr.Zero)
                {
                    WinAPIs.NetApiBufferFree(pBuf);
                }

				if (MorePtr != IntPtr.Zero)
				{
					WinAPIs.NetApiBufferFree(MorePtr);
				}

                MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}


		TheExit:
			return blnRet;
		}

		/// <summary>
		/// Fills the platform, version, server type and comment from NetServerGetInfo level 101,
		/// then the SID of the server's own account from LookupAccountName. It returns true only
		/// when the SID is found.
		/// </summary>
		private bool GetServerInfoNT()
		{
			bool blnRet = false;
			int pid = 0;
			System.IntPtr pBufServerInfo101 = System.IntPtr.Zero;
            System.IntPtr pBufSID = System.IntPtr.Zero;
            System.IntPtr ptrCacheBuf = System.IntPtr.Zero;
            int Err = 0;

			blnRet = false;
			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".GetServerInfoNT", MELRADEXBase.EnterExitTraceLevels.Low);
				if (SPIBaseW.IsWindows) WinAPIs.SetLastError(0);
				m_LastError = 0;
				// The SID stays empty if the account lookup below fails.
				m_SvrInfo.SID = string.Empty;

				// Get the Server Information - Better than looking at the registry - What WinNt thinks of itself
				Err = SPIBaseW.IsWindows ? WinAPIs.NetServerGetInfo(m_ServerName, 101, ref pBufServerInfo101) : ERROR_NOT_SUPPORTED;
				if (Err != 0)
				{
					m_LastError = Err;
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("NetServerGetInfo m_LastError={0:n0} 0x{0:x} {1}", m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), true, true);
					}
					// The retry with a null name, meaning this computer, happens only when the
					// target's short name equals the local computer name, ignoring case.
					if (m_SvrInfo.ServerName.Equals(MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase))
					{
						// See if we can get the local machien information
						m_LastError = 0;
						Err = SPIBaseW.IsWindows ? WinAPIs.NetServerGetInfo(null, 101, ref pBufServerInfo101) : ERROR_NOT_SUPPORTED;
						if (Err != 0)
						{
							m_LastError = Err;
							if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
							{
								MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("NetServerGetInfo m_LastError={0:n0} 0x{0:x} {1}", m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), true, true);
							}


                            // That did not work either. Try to get OS information at least and guess for more.
                            // Get the OS Information
                            OperatingSystem oSys = Environment.OSVersion;

							// Last fallback: the OS facts come from .NET, and Comment is left
							// unset. SV_Type is a guess from IsWorkstation, which is what IsNt
							// later tests.
							m_SvrInfo.PlatformID = (int)oSys.Platform;
							m_SvrInfo.VersionMajor = oSys.Version.Major;
							m_SvrInfo.VersionMinor = oSys.Version.Minor;

                            // Try to tell the difference between a desktop and a server (Many is the same OS Major/minor version)
						    if (IOHelper.g_cBaseW.IsWorkstation == true)
						    {
							    m_SvrInfo.SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_NT;
						    }
						    else
						    {
							    m_SvrInfo.SV_Type = WinAPIs.SV_101_TYPES.SV_TYPE_SERVER_NT;
						    }
                        }
					}
				}

				// Err is 0 when either NetServerGetInfo call succeeded. After two failures the
				// fallback values above remain.
				if (Err == 0)
				{
					// Server Information into the Structure
                    WinAPIs.SERVER_INFO_101 ServerInfo101 = (WinAPIs.SERVER_INFO_101)Marshal.PtrToStructure(pBufServerInfo101, typeof(WinAPIs.SERVER_INFO_101));
                    m_SvrInfo.PlatformID = ServerInfo101.sv101_platform_id;
					m_SvrInfo.VersionMajor = ServerInfo101.sv101_version_major;
					m_SvrInfo.VersionMinor = ServerInfo101.sv101_version_minor;
					m_SvrInfo.SV_Type = (WinAPIs.SV_101_TYPES)ServerInfo101.sv101_type;
					m_SvrInfo.Comment = ServerInfo101.sv101_comment;
				}

				// Drops the leading \\ from the full name, not the shortened form stored in
				// ServerInfo.ServerName.
				string LookupName = m_ServerName.Substring(2);

				// The SID buffer starts at 128 bytes and the domain buffer at 255 characters.
				// LookupAccountName updates both counts as it returns.
				int cbSIDLength = 128;
				int cbDomainLength = 255;
                pBufSID = IOHelper.g_cBaseW.SPI_MemoryAllocate(cbSIDLength);
				StringBuilder sbDomainName = new StringBuilder(cbDomainLength);

				WinAPIs.SID_NAME_USE eUse = default(WinAPIs.SID_NAME_USE);
				// The account name is the server's own name, looked up on that same system.
				string LookUpSystemName = LookupName;
                // On non-Windows hosts the call is skipped and the code goes to the error path
                // with ERROR_NOT_SUPPORTED.
                if (!SPIBaseW.IsWindows || WinAPIs.LookupAccountName(LookupName, LookUpSystemName, pBufSID, ref cbSIDLength, sbDomainName, ref cbDomainLength, ref eUse) == false)
                {
                    m_LastError = SPIBaseW.IsWindows ? Marshal.GetLastWin32Error() : ERROR_NOT_SUPPORTED;
                    // When the plain name maps to nothing, the lookup is retried with a trailing
                    // "$", the form of a computer account name, so "FS01" becomes "FS01$".
                    if (m_LastError == WinAPIs.ERROR_NONE_MAPPED)
					{
                        if (WinAPIs.LookupAccountName(LookupName, LookUpSystemName + "$", pBufSID, ref cbSIDLength, sbDomainName, ref cbDomainLength, ref eUse) == false)
                        {
                            m_LastError = Marshal.GetLastWin32Error();
                            if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
							{
								MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("LookupAccountName m_LastError={0:n0} 0x{0:x} {1}", m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), true, true);
							}

							goto TheExit;
						}
						else
						{
							//It worked so just reset the Error
							m_LastError = 0;
						}
					}
					else
					{
						if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
						{
							MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("LookupAccountName m_LastError={0:n0} 0x{0:x} {1}", m_LastError, SPIBaseW.DecodeAPIError(m_LastError)), true, true);
						}

						goto TheExit;
					}
				}

				// eUse and the SID buffer are valid here because one of the two lookups succeeded.
				m_SvrInfo.SIDNameUse = eUse;
				// Converts the binary SID in the buffer to its "S-1-..." string form.
				m_SvrInfo.SID = new SecurityIdentifier(pBufSID).Value;

				blnRet = true;

				goto TheExit;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
			finally
			{
                if (pBufSID != System.IntPtr.Zero)
                {
                    IOHelper.g_cBaseW.SPI_MemoryFree(ref pBufSID);
                }
				if (ptrCacheBuf != IntPtr.Zero)
				{
					WinAPIs.LocalFree(ptrCacheBuf);
				}

				if (pBufServerInfo101 != IntPtr.Zero)
				{
					WinAPIs.NetApiBufferFree(pBufServerInfo101);
				}

				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}


		TheExit:

			return blnRet;
		}

		/// <summary>
		/// Determines if the server is NT or Windows 2000
		/// </summary>
		/// <remarks>
		/// In order to use this routine some information has to be collected about the 
		/// server. See ServerName which does this
		/// </remarks>
		public bool IsNt()
		{
			bool blnRet = false;

			if (m_SvrInfo == null)
			{
				blnRet = false;
			}
			else
			{
				// True when SV_Type has either NT bit set. It is false before ServerName has been
				// set, and in the fallback path it reflects the IsWorkstation guess.
				blnRet = ((int)m_SvrInfo.SV_Type & ((int)WinAPIs.SV_101_TYPES.SV_TYPE_SERVER_NT | (int)WinAPIs.SV_101_TYPES.SV_TYPE_NT)) != 0;
			}

			return blnRet;
		}

        /// <summary>
        /// Adds a disk connection to a share. With a drive name the local device is redirected;
        /// with a UNC name only the remote connection is made. It returns true on success and
        /// stores the last code in m_LastError.
        /// </summary>
        public bool Connect(string ResourceName, string UserId = null, string Password = null, bool UserInterface = false)
        {
            bool blnRet = false;
			int pid = 0;
			string UNCPath = null;
			int fFlags = 0;
			WinAPIs.NETRESOURCE np = new WinAPIs.NETRESOURCE();
			WinAPIs.APIErrors Err = 0;

			blnRet = false;
			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".Connect", MELRADEXBase.EnterExitTraceLevels.Low);

				// The name is lowercased before the UNC conversion, so the log, the remote name
				// and any local device name are all in lowercase.
				ResourceName = ResourceName.ToLowerInvariant();
				UNCPath = IOHelper.g_cBaseW.SPI_UNCPath(ResourceName);

				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("ResourceName={0}, UNCPath={1}, UserId={2}", ResourceName, UNCPath, UserId), true, true);
				}

				if (UserInterface == true)
				{
					// CONNECT_INTERACTIVE lets Windows prompt for credentials, which is how the
					// user can cause the ERROR_CANCELLED handled below.
					fFlags = fFlags | (int)WinAPIs.NETINFOFLAGS.CONNECT_INTERACTIVE; // do this if you want the user interface
				}

				// Allow for a 2 second retry if the network logon is in process
                for (int I = 1; I <= 2; I++)
                {
                    // The NETRESOURCE is rebuilt on each attempt with the same values.
                    np = new WinAPIs.NETRESOURCE();
                    np.dwDisplayType = (int)WinAPIs.ResourceDisplayTypes.RESOURCEDISPLAYTYPE_SHARE;
                    np.dwScope = (int)WinAPIs.ResourceScopes.RESOURCE_GLOBALNET;
                    np.dwType = (int)WinAPIs.ResourceTypes.RESOURCETYPE_DISK;
                    np.dwUsage = (int)WinAPIs.ResourceUsages.RESOURCEUSAGE_CONNECTABLE;
                    np.lpComment = null;
                    np.lpLocalName = null;
                    np.lpProvider = null;
                    np.lpRemoteName = UNCPath;

                    // A name that does not start with a backslash, such as "z:", is treated as a
                    // local device to redirect, and CONNECT_REDIRECT is OR'd into the flags.
                    if (ResourceName.StartsWith(@"\") == false)
                    {
                        np.lpLocalName = ResourceName;
                        fFlags = fFlags | (int)WinAPIs.NETINFOFLAGS.CONNECT_REDIRECT;		//Redirect the local device
                    }

                    // WNetAddConnection3 takes the password before the user name. Null values make
                    // it use the default credentials.
                    Err = (WinAPIs.APIErrors)WinAPIs.WNetAddConnection3(IntPtr.Zero, ref np, Password, UserId, fFlags);

                    if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
                    {
                        MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("WNetAddConnection3 return code={0}, (0x{0:x}) {1}", Err, SPIBaseW.DecodeAPIError((int)Err)), true, true);
                    }

                    if (Err == WinAPIs.APIErrors.ERROR_CANCELLED)
                    {
                        // Canceled by user so don't bother the user by looping
                        goto TheExit;
                    }

                    if (Err == WinAPIs.APIErrors.NO_ERROR)
                    {
                        break;
                    }

                    // Only the first attempt can retry, and only for these two errors after a 2
                    // second wait. A failure on the second attempt, or any other error, returns
                    // false.
                    if (I == 1)
                    {
                        if (Err == WinAPIs.APIErrors.ERROR_SESSION_CREDENTIAL_CONFLICT || Err == WinAPIs.APIErrors.ERROR_NO_SUCH_LOGON_SESSION)
                        {
                            Thread.Sleep(2000);
                            continue;
                        }
                    }

                    goto TheExit;
                }

				blnRet = true;

				goto TheExit;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				// Exceptions are not rethrown. They turn into a false result with
				// ERROR_INVALID_DATA in m_LastError.
				Err = WinAPIs.APIErrors.ERROR_INVALID_DATA;
				goto TheExit;
			}
			finally
			{
				// m_LastError receives the final code on every path, including success and user
				// cancel.
				m_LastError = (int)Err;
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}

		TheExit:
			return blnRet;
        }

		///<summary>
		/// Use to disconnect from a resource on a network so the 
		/// to make sure the next access is offered network credentials
		///</summary>
		///<param name="ResourceName">
		/// Resource name BNF \\servername
		///</param>
		public bool Disconnect(string ResourceName)
		{
			bool blnRet = false;
			int pid = 0;

			blnRet = false;
			try
			{
				pid = MELRADEXBaseSource.cMELRADEX.MELRADEXEnter(ModuleName + ".Disconnect", MELRADEXBase.EnterExitTraceLevels.Low);

				int Err = 0;

				WinAPIs.SetLastError(0);
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Attempting WNetCancelConnection2 ResourceName={0}, fForce=True", ResourceName), true, true);
				}

				// fForce true drops the connection even when files are open, and dwFlags 0 leaves
				// any stored persistent connection in place.
				Err = WinAPIs.WNetCancelConnection2(ResourceName, 0, true);
				if (Err != 0)
				{
					if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
					{
						MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("WNetCancelConnection2 Return=0x{0:x}, {1}", Err, SPIBaseW.DecodeAPIError(Err)), true, true);
					}
				}

				m_LastError = Err;
				blnRet = Err == 0;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.MELRADEX_AssertErrAttach(ex);
				// Exceptions are swallowed and return false, leaving m_LastError at its previous
				// value.
				goto TheExit;
			}
			finally
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEXExit(pid);
			}


		TheExit:

			return blnRet;
		}

		/// <summary>
		///    Return the version of Remote Differential Compression
		/// </summary>
		public static int RDCVersion(ref int MinimumRDCVersion)
		{
			// Return the version # if already done once.
			if (m_RDCVersion >= 0)
			{
				// Values are cached after the first call because m_RDCVersion starts at -1 and any
				// completed call leaves it at 0 or more.
				MinimumRDCVersion = m_MinimumRDCVersion;
				return m_RDCVersion;
			}

			if (MELRADEXBaseSource.cMELRADEX.DebugMode == true)
			{
				//Dont require RDC on machines in Debug mode 
				m_RDCVersion = 0x10000;
				// In debug mode the version and the minimum are both 0x10000 and are cached like a
				// real result.
				m_MinimumRDCVersion = m_RDCVersion;
				MinimumRDCVersion = m_MinimumRDCVersion;
				return m_RDCVersion;
			}

			// Reset so that an earlier value does not leak into the output if the COM call fails.
			m_MinimumRDCVersion = 0;
			try
			{
				// Creates the RDC COM library. GetRDCVersion writes straight into both static
				// fields.
				RdcApi.IRdcLibrary oRDC = (RdcApi.IRdcLibrary)(new RdcApi.RdcLibrary());

				oRDC.GetRDCVersion(ref m_RDCVersion, ref m_MinimumRDCVersion);
				MinimumRDCVersion = m_MinimumRDCVersion;
				return m_RDCVersion;
			}
			catch (Exception ex)
			{
				MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, MELRADEXBaseSource.MELRADEX_Msg(4936) + MELRADEXBaseSource.MELRADEX_Msg(4937), false, -1, false, MELRADEXBase.EventSeverity.Critical, 0, ex);
				// Storing 0 caches the failure, so later calls return 0 without trying again. On
				// this path the MinimumRDCVersion argument is not assigned.
				m_RDCVersion = 0;	// Remote Differential Compression is not installed, or broken
				return m_RDCVersion;
			}
			finally
			{
				if (MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive == true)
				{
					MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("RDCVersion={0}, Minimum level needed={1}", m_RDCVersion, m_MinimumRDCVersion), true, true);
				}
			}
		}

		/// <summary>
		///    Specifies the name of the machine 
		/// </summary>
		private string m_ServerName = string.Empty;
        /// <summary>
        /// Static, so every instance shares one cached result. m_RDCVersion is -1 until RDCVersion
        /// has run once.
        /// </summary>
        private static Int32 m_MinimumRDCVersion = 0;
        private static Int32 m_RDCVersion = -1;
        private string m_ProductType = string.Empty;	//Server, WorkStation, PDC, BDC



    }
}
