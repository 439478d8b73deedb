using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Net.NetworkInformation;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Text;
using LandaRia;
using static LandaRia.MELRADEXBase;

/// <summary>
/// C#(DotNet) replacement for SPIBaseSource.BAS
/// General purpose functions supporting error handling, tracing, etc.
/// </summary>
internal static class MELRADEXBaseSource
{
	private static readonly object m_LockTextResourceMgr = new object();
	private static ResourceManager m_TextResourceMgr;
	private static bool m_MsgInit = false;
	private static bool m_MELRADEX_MsgEnabled = true;
	private static string _AppPath;

	/// <summary>
	/// SPIBase instance singleton for the current application
	/// </summary>
	internal static MELRADEXBase cMELRADEX
	{
		get
		{
			// Created lazily with default product values when no instance was assigned first; Main
			// assigns its own instance before use, so this one is not created there.
			if (_cMELRADEX == null)
			{
				_cMELRADEX = new MELRADEXBase("SPI", MELRADEXBase.ProductIds.NotSet, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false);
			}
			return _cMELRADEX;
		}
		set
		{
			// Only the first assignment, or a reset to null, replaces the instance; any other
			// change is logged with a stack trace and ignored, so every caller keeps the same
			// SPIBase.
			if (value == null || _cMELRADEX == null)
			{
				_cMELRADEX = value;
			}
			else
			{
				if (value != _cMELRADEX)
				{
					_cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Attempt to change instance of SPIBase from Instance={0} to {1} ignored. ", _cMELRADEX.InstanceId.ToString(), value.InstanceId.ToString()) + Environment.NewLine + MELRADEXBase.StackTrace(), true);
				}
			}
		}
	}

	/// <summary>
	/// True when SPIBase has been initialized for the current application
	/// </summary>
	internal static bool IsMELRADEXCommonInitialized
	{
		get
		{
			return _cMELRADEX != null;
		}
	}

	private readonly static CultureInfo m_EnglishCultureInfo = new CultureInfo("en-US");
	private static MELRADEXBase _cMELRADEX = null;

	internal static ResourceManager TextResourceMgr(bool ForceInit = false)
	{
		lock (m_LockTextResourceMgr)
		{
			if (m_MsgInit)
			{
				if (ForceInit)
				{
					m_TextResourceMgr = null;
				}
				else
				{
					return m_TextResourceMgr;
				}
			}
			// Set before the lookup and the SPI_Msg preload below, so a nested call returns the
			// current manager rather than searching the assembly again.
			m_MsgInit = true;                                // Control recursive init attempts
			if (m_TextResourceMgr == null)
			{
				// GetCallingAssembly is the assembly that called this method, so the resource is
				// looked up in the caller's manifest, not necessarily in this one.
				var callingAssembly = Assembly.GetCallingAssembly();
				foreach (string n in callingAssembly.GetManifestResourceNames())
				{
					if (n.ToLowerInvariant().EndsWith(".spitext.resources"))
					{
						// Drops the trailing ".resources" (10 characters) so the ResourceManager
						// gets the base name it expects, e.g. "App.SPIText.resources" becomes
						// "App.SPIText".
						m_TextResourceMgr = new ResourceManager(n.Substring(0, n.Length - 10), callingAssembly);
						break;
					}
				}
			}
		}
		// This check and the preload run outside the lock, because SPI_Msg calls back into this
		// method and would otherwise nest the lock.
		if (m_TextResourceMgr == null)
		{
			MELRADEX_MsgEnabled = false;
		}
		else
		{
			MELRADEX_Msg("xlxll");                                       // Load some standard messages
		}
		return m_TextResourceMgr;
	}

	/// <summary>
	/// True to enable SPI_Msg functions
	/// </summary>
	internal static bool MELRADEX_MsgEnabled
	{
		get
		{
			if (TextResourceMgr() == null)
			{
				m_MELRADEX_MsgEnabled = false;
			}
			return m_MELRADEX_MsgEnabled;
		}
		set
		{
			m_MELRADEX_MsgEnabled = value;
		}
	}

	/// <summary>
	/// Return text resource using current UI Language from either localized version of SPIText private resource or an English version of host application.
	/// </summary>
	/// <param name="Key">Text resource identifier</param>
	/// <returns>Localized string or "Undefined Msg: key" when key not found</returns>
	internal static string MELRADEX_Msg(string Key)
	{
		string sResult = null;
		try
		{
			var m = TextResourceMgr();
			if (m != null)
			{
				sResult = TextResourceMgr().GetString(Key);
			}
			if (sResult == null)
			{
				sResult = "Undefined Msg: " + Key;
			}
			else
			{
				// For a non-English UI culture, the English text is also written to the trace when
				// it differs, so a log in another language can still be read against the English
				// wording.
				if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
				{
					if (_cMELRADEX != null)
					{
						if (cMELRADEX.cMELRADEXLog.LogIsActive)                           // Is differential trace supported?
						{
							string sEnglish = m.GetString(Key, m_EnglishCultureInfo);
							if (sEnglish != sResult)
							{
								_cMELRADEX.cMELRADEXLog.InsertMsg("SPI_Msg " + Key + "=" + sEnglish, true);
							}
						}
					}
				}
			}
		}
		catch (MissingManifestResourceException e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			MELRADEX_MsgEnabled = false;
			sResult = "Undefined Msg: " + Key;
		}
		catch (Exception e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			sResult = "Undefined Msg: " + Key;
		}
		return sResult;
	}

	/// <summary>
	/// Return text resource using current UI Language from either localized version of SPIText private resource or an English version of host application.
	/// </summary>
	/// <param name="Key">Text resource identifier</param>
	/// <returns>Localized string or "Undefined Msg: key" when key not found</returns>
	internal static string MELRADEX_Msg(string Key, CultureInfo CultureInfo)
	{
		var sResult = default(string);
		try
		{
			var m = TextResourceMgr();
			if (m != null)
			{
				sResult = TextResourceMgr().GetString(Key, CultureInfo);
			}
			if (sResult == null)
			{
				sResult = "Undefined Msg: " + Key;
			}
			else
			{
				if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
				{
					if (_cMELRADEX != null)
					{
						if (_cMELRADEX.cMELRADEXLog.LogIsActive)                          // Is differential trace supported?
						{
							string English = m.GetString(Key, m_EnglishCultureInfo);
							if (English != sResult)
							{
								_cMELRADEX.cMELRADEXLog.InsertMsg("SPI_Msg " + Key + "=" + English, true);
							}
						}
					}
				}
			}
		}
		catch (MissingManifestResourceException e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			MELRADEX_MsgEnabled = false;
			sResult = "Undefined Msg: " + Key;
		}
		catch (Exception e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			sResult = "Undefined Msg: " + Key;
		}
		return sResult;
	}

	/// <summary>
	/// Returns localized string where MsgNumber is the resource Key and Inserts are optional substitution parameters.
	/// Returns "Undefined Msg: key" when key not found.
	/// </summary>
	/// <param name="MsgNumber">Numeric msg key</param>
	/// <param name="Inserts">Substitution parameters</param>
	/// <returns>Localized string</returns>
	internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
	{
		string sResult = null;
		var sEnglish = default(string);
		try
		{
			var m = TextResourceMgr();
			if (m != null)
			{
				sResult = TextResourceMgr().GetString(MsgNumber.ToString());
			}
			if (sResult == null)
			{
				sResult = "Undefined Msg: " + MsgNumber.ToString();
			}
			else
			{
				if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
				{
					if (_cMELRADEX != null)
					{
						if (cMELRADEX.cMELRADEXLog.LogIsActive)                           // Is differential trace supported?
						{
							sEnglish = m.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
						}
					}
				}
			}
			if (Inserts.Length > 0)
			{
				// Inserts go in by position only when the text has a placeholder; otherwise they
				// are appended with spaces, e.g. "Not found" with "a.txt" gives "Not found a.txt".
				if (sResult.IndexOf('{') >= 0)
				{
					sResult = string.Format(sResult, Inserts);
					if (!string.IsNullOrWhiteSpace(sEnglish))
					{
						sEnglish = string.Format(sEnglish, Inserts);
					}
				}
				else
				{
					sResult = sResult + " " + string.Join(" ", Inserts);
					if (!string.IsNullOrWhiteSpace(sEnglish))
					{
						sEnglish = sEnglish + " " + string.Join(" ", Inserts);
					}
				}
			}
		}
		catch (FormatException)
		{
			int I = 0;
			string sExtra = "";
			string sExtraEnglish = "";
			var sTest = default(string);
			foreach (string Var in Inserts)
			{
				sTest = sResult.Replace("{" + I + "}", Var);
				if (sTest == sResult)
				{
					sExtra += " " + Var;
				}
				else
				{
					sResult = sTest;
				}
				if (!string.IsNullOrWhiteSpace(sEnglish))
				{
					sTest = sEnglish.Replace("{" + I + "}", Var);
					if (sTest == sEnglish)
					{
						sExtraEnglish += " " + Var;
					}
					else
					{
						sEnglish = sTest;
					}
				}
				I += 1;
			}
			sResult += sExtra;
			if (!string.IsNullOrWhiteSpace(sEnglish))
			{
				sEnglish += sExtraEnglish;
			}
		}
		catch (MissingManifestResourceException e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			MELRADEX_MsgEnabled = false;
			sResult = "Undefined Msg: " + MsgNumber.ToString();
		}
		catch (Exception e)
		{
			if (IsMELRADEXCommonInitialized)
			{
				MELRADEX_AssertErrAttach(e);
			}
			sResult = "Undefined Msg: " + MsgNumber.ToString();
		}
		finally
		{
			// Runs on every path, so the English version is traced even when the formatting above
			// failed.
			if (!string.IsNullOrWhiteSpace(sEnglish))
			{
				if (_cMELRADEX != null)
				{
					if (_cMELRADEX.cMELRADEXLog.LogIsActive)                          // Is differential trace requested?
					{
						cMELRADEX.cMELRADEXLog.InsertMsg(sEnglish, true);
					}
				}
			}
		}
		return sResult;
	}

	/// <summary>
	/// Check a Microsoft .NET assembly signature against a specified value
	/// </summary>
	/// <param name="Token">Unsigned 64-bit integer containing assembly's value</param>
	/// <param name="RaiseError">True to throw an ApplicationException on failure</param>
	/// <returns>True when token matches</returns>
	internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
	{
		byte[] PublicKey = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
		ulong V = 0UL;
		// Packs the 8-byte public key token big-endian into one ulong, first byte in the top bits,
		// to compare with Token.
		for (int I = 0; I <= 7; I += 1)
		{
			V = (V << 8) | (PublicKey[I]);
		}
		if (V != Token)
		{
			if (RaiseError)
			{
				throw new ApplicationException("Assembly has invalid signature. ");
			}
			return false;
		}
		return true;
	}

	/// <summary>
	/// Returns calling assembly's product version
	/// </summary>
	internal static string MELRADEX_ProductVersion()
	{
		
		var sResult = default(string);
		try
		{
			sResult = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location).ProductVersion;
			// I > 0 leaves a version that starts with "+" untouched.
			int I = sResult.LastIndexOf("+");
			if (I > 0)
			{
				// Strip off any git commit id appended to productversion
				sResult = sResult.Substring(0, I);
			}
		}
		catch (Exception e)
		{
			if (_cMELRADEX != null)
			{
				_cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.NA, MELRADEXBase.EventCategory.Appl, e);
			}
			// Versions that cannot be read fall back to fixed text so that creating SPIBase never
			// fails.
			sResult = "(Unknown)";
		}
		return sResult;
	}

	/// <summary>
	/// Get file version of this assembly
	/// </summary>
	internal static string MELRADEX_AssemblyFileVersion()
	{
		try
		{
			return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
		}
		catch (Exception e)
		{
			if (_cMELRADEX != null)
			{
				_cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.NA, MELRADEXBase.EventCategory.Appl, e);
			}
			return "";
		}
	}

	/// <summary>
	/// Convert an exception to a SPIException (if required) and attach to SPI_ThreadException
	/// </summary>
	internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
	{
		cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, MELRADEXBase.EventSeverity.NA, MELRADEXBase.EventCategory.Appl, Exception, Suffix);
		var X = cMELRADEX.MELRADEX_ThreadException;
		// Only errors and anything more severe force a flush of all threads' buffers; lesser
		// events stay buffered.
		if (X.EventSeverity >= MELRADEXBase.EventSeverity.Err)
		{
			cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();                        // Without this, last error message might not make it into trace.
		}
		return X;
	}

	public static string AppPath
	{
		get
		{
			// Resolved once and cached; in debug mode the listed products are pointed at their
			// fixed install folders.
			if (string.IsNullOrWhiteSpace(_AppPath))
			{
				_AppPath = cMELRADEX.MELRADEX_GetAppPath();
				if (cMELRADEX.DebugMode)
				{
					switch (cMELRADEX.MELRADEX_ProductId)
					{
						// in MFT debug mode, find everything in the MFT production install location
						case MELRADEXBase.ProductIds.MFT:
						case MELRADEXBase.ProductIds.SureSync:
						case MELRADEXBase.ProductIds.MFTService:
							_AppPath = @"C:\Program Files (x86)\BravaDor\SureSync MFT\";
							break;
						// in 9 debug mode, find everything in the production install location
						case MELRADEXBase.ProductIds.Sync9:
						case MELRADEXBase.ProductIds.Sync9Utilities:
						case MELRADEXBase.ProductIds.Sync9ConfigurationTester:
						case MELRADEXBase.ProductIds.VmWareCbt:
						case MELRADEXBase.ProductIds.Sync9Service:
							_AppPath = @"C:\Program Files (x86)\BravaDor\SureSync 9\";
							break;
						default:
							break;
					}
				}
			}
			return _AppPath;
		}
	}

}
