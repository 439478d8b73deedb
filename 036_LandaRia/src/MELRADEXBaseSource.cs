/*
 * Resolves localized message text from an embedded resource set and holds the single process-wide
 * MELRADEXBase instance that messages and errors are reported through. TextResourceMgr locates the
 * resource set once, under a lock, and the three MELRADEX_Msg overloads read from it. When a key
 * is absent or the lookup fails, they return an "Undefined Msg: " string instead. When the UI
 * culture is not English and the log is active, the English text is also written to the log. The
 * version, signature-token and application-path helpers read the assembly's metadata.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Resources;
using LandaRia;

internal static class MELRADEXBaseSource
{
    private static ResourceManager m_TextResourceMgr;
    private static bool m_MsgInit;
    private static string _AppPath;
    private static readonly object m_LockTextResourceMgr = new object();
    /// <summary>
    /// Starts true and is cleared when no resource set is found or when a lookup raises
    /// MissingManifestResourceException.
    /// </summary>
    private static bool m_MELRADEX_MsgEnabled = true;
    private static readonly CultureInfo m_EnglishCultureInfo = new CultureInfo("en-US");
    /// <summary>
    /// Stays null until cMELRADEX is first read or set; IsMELRADEXCommonInitialized tests it
    /// without creating an instance.
    /// </summary>
    private static MELRADEXBase _cMELRADEX = null;

    internal static MELRADEXBase cMELRADEX
    {
        get
        {
            // Reading this property creates an instance on first use, so error paths elsewhere
            // check _cMELRADEX or IsMELRADEXCommonInitialized before reporting through it.
            if (_cMELRADEX == null)
            {
                // The getter creates a default instance on first use. Check
                // IsMELRADEXCommonInitialized first when creation must be avoided.
                _cMELRADEX = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.None, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false, MELRADEXBase.MELRADEXProgramIds.Unknown);
            }
            return _cMELRADEX;
        }
        // A null value resets the instance, and the first non-null value is accepted. A later,
        // different instance is logged with a stack trace and ignored, so the first one stays in
        // place; assigning the same instance does nothing.
        set
        {
            if (value == null || _cMELRADEX == null)
            {
                _cMELRADEX = value;
                return;
            }
            if (!ReferenceEquals(value, _cMELRADEX))
            {
                _cMELRADEX.cMELRADEXLog.InsertMsg($"Attempt to change instance of MELRADEXBase from Instance={_cMELRADEX.InstanceId.ToString()} to {value.InstanceId.ToString()} ignored. "
                    + Environment.NewLine + MELRADEXBase.StackTrace(true, 1), true, true);
            }
        }
    }

    internal static bool IsMELRADEXCommonInitialized
    {
        get { return _cMELRADEX != null; }
    }

    /// <summary>
    /// m_MsgInit makes the resource search run only once. ForceInit discards the cached manager and
    /// searches again; if that search finds nothing, the manager stays null.
    /// </summary>
    internal static ResourceManager TextResourceMgr(bool ForceInit = false)
    {
        lock (m_LockTextResourceMgr)
        {
            if (m_MsgInit)
            {
                if (ForceInit)
                    m_TextResourceMgr = null;
                else
                    return m_TextResourceMgr;
            }
            m_MsgInit = true;

            if (m_TextResourceMgr == null)
            {
                // Find the embedded text resources and strip the ".resources" suffix to get the base name.
                foreach (string ResourceName in Assembly.GetCallingAssembly().GetManifestResourceNames())
                {
                    // The suffix match is case-insensitive. Removing the last 10 characters
                    // (".resources") gives the base name, for example "X.SpiText.resources"
                    // becomes "X.SpiText".
                    if (ResourceName.ToLowerInvariant().EndsWith(".spitext.resources"))
                    {
                        m_TextResourceMgr = new ResourceManager(ResourceName.Substring(0, ResourceName.Length - 10), Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }

        // These steps run outside the lock. The MELRADEX_Msg call re-enters TextResourceMgr, which
        // returns the cached manager at once because m_MsgInit is already set, so it does not
        // recurse further.
        if (m_TextResourceMgr == null)
            MELRADEX_MsgEnabled = false;
        else
            MELRADEX_Msg("xlxll");

        return m_TextResourceMgr;
    }

    internal static bool MELRADEX_MsgEnabled
    {
        get
        {
            // Reading the flag forces the resource lookup, and a missing resource set turns the
            // flag false even after it was set true.
            if (TextResourceMgr(false) == null)
                m_MELRADEX_MsgEnabled = false;
            return m_MELRADEX_MsgEnabled;
        }
        set
        {
            m_MELRADEX_MsgEnabled = value;
        }
    }

    /// <summary>
    /// Looks the key up in the current UI culture. For a non-English culture with an active log,
    /// the English text is also logged when it differs, so log readers see English.
    /// </summary>
    internal static string MELRADEX_Msg(string Key)
    {
        string Msg = null;
        try
        {
            ResourceManager ResMgr = TextResourceMgr(false);
            if (ResMgr != null)
                Msg = TextResourceMgr(false).GetString(Key);

            if (Msg == null)
            {
                Msg = "Undefined Msg: " + Key;
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                string EnglishMsg = ResMgr.GetString(Key, m_EnglishCultureInfo);
                if (EnglishMsg != Msg)
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + EnglishMsg.ToString(), true, true);
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }

    /// <summary>
    /// Behaves the same as the single-key overload, but looks the text up in the given culture
    /// rather than the current UI culture.
    /// </summary>
    internal static string MELRADEX_Msg(string Key, CultureInfo CultureInfo)
    {
        string Msg = null;
        try
        {
            ResourceManager ResMgr = TextResourceMgr(false);
            if (ResMgr != null)
                Msg = TextResourceMgr(false).GetString(Key, CultureInfo);

            if (Msg == null)
            {
                Msg = "Undefined Msg: " + Key;
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                string EnglishMsg = ResMgr.GetString(Key, m_EnglishCultureInfo);
                if (EnglishMsg != Msg)
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + EnglishMsg.ToString(), true, true);
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }

    /// <summary>
    /// The message number, converted to a string, is the resource key. If the text has a '{', the
    /// inserts are formatted into it; otherwise they are appended with spaces, so "Copied" with
    /// inserts "3" and "files" gives "Copied 3 files".
    /// </summary>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
        string EnglishMsg = "";
        string Msg = null;
        try
        {
            ResourceManager ResMgr = TextResourceMgr(false);
            if (ResMgr != null)
                Msg = TextResourceMgr(false).GetString(MsgNumber.ToString());

            if (Msg == null)
            {
                Msg = "Undefined Msg: " + MsgNumber.ToString();
            }
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                EnglishMsg = ResMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
            }

            // An undefined number yields "Undefined Msg: N", which has no '{', so any inserts are
            // appended to it.
            if (Inserts.Length != 0)
            {
                if (Msg.IndexOf('{') >= 0)
                {
                    Msg = string.Format(Msg, Inserts);
                    if (!string.IsNullOrWhiteSpace(EnglishMsg))
                        EnglishMsg = string.Format(EnglishMsg, Inserts);
                }
                else
                {
                    Msg = Msg + " " + string.Join(" ", Inserts);
                    if (!string.IsNullOrWhiteSpace(EnglishMsg))
                        EnglishMsg = EnglishMsg + " " + string.Join(" ", Inserts);
                }
            }
        }
        catch (FormatException)
        {
            // Message text has bad placeholders, so substitute what we can and append the rest.
            int InsertIndex = 0;
            // When string.Format throws, Msg still holds the raw text. For "{0} of {2}" with
            // inserts "a" and "b", {0} becomes "a"; "{1}" is not present, so "b" is appended,
            // giving "a of {2} b".
            string Unmatched = "";
            string Replaced = null;
            foreach (string Insert in Inserts)
            {
                Replaced = Msg.Replace("{" + InsertIndex.ToString() + "}", Insert);
                if (Replaced == Msg)
                    Unmatched = Unmatched + " " + Insert;
                else
                    Msg = Replaced;

                if (!string.IsNullOrWhiteSpace(EnglishMsg))
                    EnglishMsg = EnglishMsg.Replace("{" + InsertIndex.ToString() + "}", Insert);

                InsertIndex++;
            }
            Msg += Unmatched;
            if (!string.IsNullOrWhiteSpace(EnglishMsg))
                EnglishMsg += Unmatched;
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex, "", "");
            Msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        finally
        {
            // The English text is logged here once, after any insert handling, so it is also
            // written after the FormatException recovery.
            if (!string.IsNullOrWhiteSpace(EnglishMsg) && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
                _cMELRADEX.cMELRADEXLog.InsertMsg(EnglishMsg, true, true);
        }
        return Msg;
    }

    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
    {
        // Packs the first eight bytes of the public key token into a ulong, with byte 0 ending up
        // most significant. For example, the bytes 01 through 08 give 0x0102030405060708. A
        // mismatch throws or returns false, depending on RaiseError.
        byte[] KeyToken = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
        ulong AssemblyToken = 0ul;
        for (int Index = 0; Index <= 7; Index++)
        {
            AssemblyToken = AssemblyToken << 8 | KeyToken[Index];
        }
        if (AssemblyToken != Token)
        {
            if (RaiseError)
                throw new ApplicationException("Assembly has invalid signature. ");
            return false;
        }
        return true;
    }

    internal static string MELRADEX_ProductVersion()
    {
        string Version;
        try
        {
            // Uses the calling assembly here, whereas MELRADEX_AssemblyFileVersion uses the
            // executing assembly.
            Version = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location).ProductVersion;
            // Strip any source revision suffix.
            int PlusPos = Version.LastIndexOf("+");
            // Strips the suffix from "1.2.3+abc" to give "1.2.3". A '+' at position 0 is left
            // alone.
            if (PlusPos > 0)
                Version = Version.Substring(0, PlusPos);
        }
        catch (Exception ex)
        {
            // Only the backing field is checked, because the cMELRADEX getter calls this method
            // while creating the instance; reading the property here would re-enter that creation.
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Event_None, MELRADEXBase.EventCategory.None, ex, "");
            Version = "(Unknown)";
        }
        return Version;
    }

    internal static string MELRADEX_AssemblyFileVersion()
    {
        try
        {
            return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception ex)
        {
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Event_None, MELRADEXBase.EventCategory.None, ex, "");
            return "";
        }
    }

    /// <summary>
    /// Unlike the guarded callers, this reads cMELRADEX directly and so creates the instance if
    /// none exists. A resulting severity of 50 or more flushes buffered log lines from all threads.
    /// </summary>
    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, MELRADEXBase.EventSeverity.Event_None, MELRADEXBase.EventCategory.None, Exception, Suffix);
        MELRADEXException ThreadException = cMELRADEX.MELRADEX_ThreadException;
        if ((int)ThreadException.EventSeverity >= 50)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        return ThreadException;
    }

    public static string AppPath
    {
        get
        {
            // The path is cached after the first non-blank result. In debug mode, the listed
            // product ids replace it with a fixed install folder, and any other id keeps the value
            // from MELRADEX_GetAppPath.
            if (string.IsNullOrWhiteSpace(_AppPath))
            {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                if (cMELRADEX.DebugMode)
                {
                    // When debugging, use the installed product folder.
                    switch (cMELRADEX.MELRADEX_ProductId)
                    {
                        case MELRADEXBase.ProductIds.SureSyncMFT:
                        case MELRADEXBase.ProductIds.MFTService:
                        case MELRADEXBase.ProductIds.MFTHub:
                            _AppPath = "C:\\Program Files (x86)\\Northwind Works\\SureSync MFT\\";
                            break;
                        case MELRADEXBase.ProductIds.SureSync9:
                        case MELRADEXBase.ProductIds.SyncLockStatus9:
                        case MELRADEXBase.ProductIds.MELRADEXComService9:
                        case MELRADEXBase.ProductIds.SQLProtect9:
                        case MELRADEXBase.ProductIds.SyncEndpoint9:
                            _AppPath = "C:\\Program Files (x86)\\Northwind Works\\SureSync 9\\";
                            break;
                    }
                }
            }
            return _AppPath;
        }
    }
}
