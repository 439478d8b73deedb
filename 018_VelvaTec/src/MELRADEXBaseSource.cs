/*
 * Holds process-wide shared state: a lazily created MELRADEXBase instance used for logs and error
 * reports, and localized message text. The first message lookup finds a resource file in the
 * calling assembly under a lock and caches its ResourceManager. Each MELRADEX_Msg overload falls
 * back to "Undefined Msg: " text. When the UI culture is not English and logging is active, it
 * also logs the English wording. The version helpers and AppPath read assembly file data and the
 * application path, and report failures only if the shared instance already exists.
 */
using LandaRia;
using System;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Resources;

internal static class MELRADEXBaseSource
{
    /// <summary>
    /// Null before the first load and also when no matching resource was found.
    /// </summary>
    private static ResourceManager m_TextResourceMgr;
    /// <summary>
    /// Set on the first TextResourceMgr call even when nothing is found, so later calls return the
    /// cached result (possibly null) without rescanning unless ForceInit is passed.
    /// </summary>
    private static bool m_MsgInit;
    private static string _AppPath;
    /// <summary>
    /// Guards the one-time resource scan so that two threads making the first call at the same time
    /// do not both build a ResourceManager.
    /// </summary>
    private static readonly object m_LockTextResourceMgr = new object();
    /// <summary>
    /// Cleared when no resource manager exists or a MissingManifestResourceException occurs; the
    /// getter also forces it false while the manager is null.
    /// </summary>
    private static bool m_MELRADEX_MsgEnabled = true;
    private static readonly CultureInfo m_EnglishCultureInfo = new CultureInfo("en-US");
    private static MELRADEXBase _cMELRADEX = null;

    /// <summary>
    /// The getter builds a default instance on first use, without locking. The setter accepts any
    /// value while nothing is set and always accepts null; null clears the instance, so the next
    /// get builds a new default. A different non-null instance is ignored and only logged with a
    /// stack trace.
    /// </summary>
    internal static MELRADEXBase cMELRADEX
    {
        get
        {
            if (_cMELRADEX == null)
            {
                _cMELRADEX = new MELRADEXBase("MELRADEX", default(MELRADEXBase.ProductIds), MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false, default(MELRADEXBase.MELRADEXProgramIds));
            }
            return _cMELRADEX;
        }
        set
        {
            if (value == null || _cMELRADEX == null)
            {
                _cMELRADEX = value;
                return;
            }
            if (value != _cMELRADEX)
            {
                string format = "Attempt to change instance of MELRADEXBase from Instance={0} to {1} ignored. ";
                _cMELRADEX.cMELRADEXLog.InsertMsg(string.Format(format, _cMELRADEX.InstanceId.ToString(), value.InstanceId.ToString()) + Environment.NewLine + MELRADEXBase.StackTrace(true, 1), true, true);
            }
        }
    }

    /// <summary>
    /// Reads the field directly, so callers can test for an instance without the cMELRADEX getter
    /// creating a default one.
    /// </summary>
    internal static bool IsMELRADEXCommonInitialized
    {
        get
        {
            return _cMELRADEX != null;
        }
    }

    /// <summary>
    /// Returns the cached ResourceManager, scanning on the first call or when ForceInit is true. It
    /// takes the first manifest resource of the calling assembly whose name ends in
    /// ".spitext.resources" in any letter case. It then cuts the 10-character ".resources" suffix
    /// to get the base name, so "App.Text.SpiText.resources" gives "App.Text.SpiText".
    /// </summary>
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
            m_MsgInit = true;
            if (m_TextResourceMgr == null)
            {
                foreach (string resourceName in Assembly.GetCallingAssembly().GetManifestResourceNames())
                {
                    if (resourceName.ToLower().EndsWith(".spitext.resources"))
                    {
                        m_TextResourceMgr = new ResourceManager(resourceName.Substring(0, resourceName.Length - 10), Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }
        // Runs outside the lock; MELRADEX_Msg calls back into this method and returns early,
        // because m_MsgInit is already set.
        if (m_TextResourceMgr == null)
        {
            MELRADEX_MsgEnabled = false;
        }
        else
        {
            // Looks up a fixed key once right after loading and discards the result; any lookup
            // failure is handled inside MELRADEX_Msg.
            MELRADEX_Msg("xlxll");
        }
        return m_TextResourceMgr;
    }

    /// <summary>
    /// Reading the getter triggers the resource load if it has not happened yet.
    /// </summary>
    internal static bool MELRADEX_MsgEnabled
    {
        get
        {
            if (TextResourceMgr(false) == null)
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
    /// Looks up a key in the current UI culture and never returns null: a missing key or resource
    /// gives "Undefined Msg: " plus the key. If the UI culture name does not start with "en-" and
    /// an active log exists, the English text is logged when it differs. A
    /// MissingManifestResourceException also turns messages off. Errors go to
    /// MELRADEX_AssertErrAttach only when an instance exists, since that call would otherwise
    /// create one.
    /// </summary>
    internal static string MELRADEX_Msg(string Key)
    {
        string msg = null;
        try
        {
            ResourceManager resourceMgr = TextResourceMgr(false);
            if (resourceMgr != null)
            {
                msg = TextResourceMgr(false).GetString(Key);
            }
            if (msg == null)
            {
                msg = "Undefined Msg: " + Key;
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                string englishMsg = resourceMgr.GetString(Key, m_EnglishCultureInfo);
                if (englishMsg != msg)
                {
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + englishMsg.ToString(), true, true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            MELRADEX_MsgEnabled = false;
            msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            msg = "Undefined Msg: " + Key;
        }
        return msg;
    }

    /// <summary>
    /// Looks up the text in the given culture. Here CultureInfo.CurrentUICulture still names the
    /// static property of the type, so whether English wording is logged depends on the thread's UI
    /// culture, not on the argument.
    /// </summary>
    internal static string MELRADEX_Msg(string Key, CultureInfo CultureInfo)
    {
        string msg = null;
        try
        {
            ResourceManager resourceMgr = TextResourceMgr(false);
            if (resourceMgr != null)
            {
                msg = TextResourceMgr(false).GetString(Key, CultureInfo);
            }
            if (msg == null)
            {
                msg = "Undefined Msg: " + Key;
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                string englishMsg = resourceMgr.GetString(Key, m_EnglishCultureInfo);
                if (englishMsg != msg)
                {
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + englishMsg.ToString(), true, true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            MELRADEX_MsgEnabled = false;
            msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            msg = "Undefined Msg: " + Key;
        }
        return msg;
    }

    /// <summary>
    /// The key is the decimal text of MsgNumber. Text containing '{' goes through string.Format;
    /// otherwise the inserts are appended with spaces, so "Done" with "a","b" gives "Done a b". A
    /// missing message 42 with insert "x" gives "Undefined Msg: 42 x".
    /// </summary>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
        // Stays empty unless the UI culture is non-English and logging is active, so in the usual
        // case the finally block logs nothing.
        string englishMsg = "";
        string msg = null;
        try
        {
            ResourceManager resourceMgr = TextResourceMgr(false);
            if (resourceMgr != null)
            {
                msg = TextResourceMgr(false).GetString(MsgNumber.ToString());
            }
            if (msg == null)
            {
                msg = "Undefined Msg: " + MsgNumber.ToString();
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                englishMsg = resourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
            }
            if (Inserts.Length != 0)
            {
                if (msg.IndexOf('{') >= 0)
                {
                    msg = string.Format(msg, Inserts);
                    if (!string.IsNullOrWhiteSpace(englishMsg))
                    {
                        englishMsg = string.Format(englishMsg, Inserts);
                    }
                }
                else
                {
                    msg = msg + " " + string.Join(" ", Inserts);
                    if (!string.IsNullOrWhiteSpace(englishMsg))
                    {
                        englishMsg = englishMsg + " " + string.Join(" ", Inserts);
                    }
                }
            }
        }
        catch (FormatException)
        {
            // Reached when a placeholder index exceeds the inserts or a brace is malformed. Each
            // "{n}" is then replaced literally by insert n, so "{0} and {1}" with only "a" gives
            // "a and {1}".
            int index = 0;
            string leftover = "";
            string replaced = null;
            foreach (string insert in Inserts)
            {
                replaced = msg.Replace("{" + index.ToString() + "}", insert);
                if (replaced == msg)
                {
                    leftover = leftover + " " + replaced;
                }
                else
                {
                    msg = replaced;
                }
                if (!string.IsNullOrWhiteSpace(englishMsg))
                {
                    replaced = englishMsg.Replace("{" + index.ToString() + "}", insert);
                    if (replaced == englishMsg)
                    {
                        leftover = leftover + " " + replaced;
                    }
                    else
                    {
                        englishMsg = replaced;
                    }
                }
                index++;
            }
            msg += leftover;
            if (!string.IsNullOrWhiteSpace(englishMsg))
            {
                englishMsg += leftover;
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            MELRADEX_MsgEnabled = false;
            msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(ex, "", "");
            }
            msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        finally
        {
            // Runs on every path, so the English wording, filled with the same inserts, is logged
            // once even after a caught error.
            if (!string.IsNullOrWhiteSpace(englishMsg) && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                _cMELRADEX.cMELRADEXLog.InsertMsg(englishMsg, true, true);
            }
        }
        return msg;
    }

    /// <summary>
    /// Packs the first eight bytes of this assembly's public key token, most significant first,
    /// into a ulong. For example, bytes 01 02 03 04 05 06 07 08 give 0x0102030405060708. The token
    /// must have at least eight bytes. A mismatch throws when RaiseError is true and otherwise
    /// returns false.
    /// </summary>
    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
    {
        byte[] keyToken = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
        ulong tokenValue = 0ul;
        for (int i = 0; i <= 7; i++)
        {
            tokenValue = tokenValue << 8 | keyToken[i];
        }
        if (tokenValue != Token)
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
    /// Drops everything from the last '+', so "2.1.0+abc123" becomes "2.1.0"; a '+' at index 0 is
    /// kept. Failures give "(Unknown)" and are reported only if an instance exists, because the
    /// cMELRADEX getter calls this while building the default instance.
    /// </summary>
    internal static string MELRADEX_ProductVersion()
    {
        string version;
        try
        {
            version = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location).ProductVersion;
            int plusIndex = version.LastIndexOf("+");
            if (plusIndex > 0)
            {
                version = version.Substring(0, plusIndex);
            }
        }
        catch (Exception ex)
        {
            if (_cMELRADEX != null)
            {
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), ex, "");
            }
            version = "(Unknown)";
        }
        return version;
    }

    /// <summary>
    /// Reads the executing assembly, not the calling one as the product version does; returns an
    /// empty string on failure.
    /// </summary>
    internal static string MELRADEX_AssemblyFileVersion()
    {
        try
        {
            return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception ex)
        {
            if (_cMELRADEX != null)
            {
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), ex, "");
            }
            return "";
        }
    }

    /// <summary>
    /// Reports through the shared instance, creating a default one if none exists, then reads
    /// MELRADEX_ThreadException. A severity of 50 or more flushes buffered log lines for all
    /// threads before the recorded exception is returned.
    /// </summary>
    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), Exception, Suffix);
        MELRADEXException threadException = cMELRADEX.MELRADEX_ThreadException;
        if ((int)threadException.EventSeverity >= 50)
        {
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        }
        return threadException;
    }

    /// <summary>
    /// Cached after the first non-blank value. In debug mode a fixed install folder chosen by
    /// product id replaces it; ids outside the listed cases keep the value from
    /// MELRADEX_GetAppPath.
    /// </summary>
    public static string AppPath
    {
        get
        {
            if (string.IsNullOrWhiteSpace(_AppPath))
            {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                if (cMELRADEX.DebugMode)
                {
                    switch (cMELRADEX.MELRADEX_ProductId)
                    {
                        case MELRADEXBase.ProductIds.SureSyncMFT:
                        case MELRADEXBase.ProductIds.SureSyncMFTAgent:
                        case MELRADEXBase.ProductIds.SureSyncMFTEditor:
                            _AppPath = "C:\\Program Files (x86)\\Fabrikam Labs\\SureSync MFT\\";
                            break;
                        case MELRADEXBase.ProductIds.SureSync9:
                        case MELRADEXBase.ProductIds.SureSync9Agent:
                        case MELRADEXBase.ProductIds.SureSync9Service:
                        case MELRADEXBase.ProductIds.SureSync9Editor:
                        case MELRADEXBase.ProductIds.SureSync9Status:
                            _AppPath = "C:\\Program Files (x86)\\Fabrikam Labs\\SureSync 9\\";
                            break;
                    }
                }
            }
            return _AppPath;
        }
    }
}
