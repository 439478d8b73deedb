/*
 * Supplies process-wide helpers around one lazily created MELRADEXBase instance: tracing, error
 * attachment, version strings and the application path. Localized message text comes from a single
 * embedded resource that is found by its name suffix and cached on first use. Each MELRADEX_Msg
 * overload reads from it and falls back to an "Undefined Msg" text when a key is missing or the
 * lookup fails. Under a non-English UI culture with logging active, each overload also logs the
 * English wording. Error paths here check IsMELRADEXCommonInitialized or use the backing field, so
 * reporting a failure from them does not create the shared instance.
 */
using System;
using System.Linq;
using System.Text;
using LandaRia;
using System.Reflection;
using System.Resources;
using System.Diagnostics;
using System.Globalization;

internal static class MELRADEXBaseSource
{
    private static readonly object m_LockTextResourceMgr = new object();
    private static bool m_MELRADEX_MsgEnabled = true;
    /// <summary>
    /// Fixed en-US culture used to fetch the English wording of a message for the log.
    /// </summary>
    private static readonly System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");
    private static MELRADEXBase _cMELRADEX = null;
    internal static MELRADEXBase cMELRADEX
    {
        get
        {
            // Lazy creation calls MELRADEX_ProductVersion and MELRADEX_AssemblyFileVersion, whose
            // catch blocks use _cMELRADEX rather than this property, so a failure there cannot
            // re-enter creation.
            if (_cMELRADEX == null)
                _cMELRADEX = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.None, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false, MELRADEXBase.MELRADEXProgramIds.None);
            return _cMELRADEX;
        }
        set
        {
            // An instance can be set when none exists, and null clears it. Replacing an existing
            // instance with a different one is logged with a stack trace and ignored, and setting
            // the same instance does nothing.
            if (value == null || _cMELRADEX == null)
                _cMELRADEX = value;
            else
            {
                if (object.ReferenceEquals(value, _cMELRADEX) == false)
                    _cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("Attempt to change instance of MELRADEXBase from Instance={0} to {1} ignored. ", _cMELRADEX.InstanceId.ToString(), value.InstanceId.ToString()) + Environment.NewLine + MELRADEXBase.StackTrace(true, 1), true, true);
            }
        }
    }

    internal static bool IsMELRADEXCommonInitialized
    {
        // Reads the field without triggering lazy creation.
        get { return _cMELRADEX != null; }
    }

    private static ResourceManager m_TextResourceMgr = null;

    /// <summary>
    /// Set before the resource scan, so nested calls made during initialization, such as the
    /// MELRADEX_Msg call below, return the cached value instead of scanning again.
    /// </summary>
    private static bool m_MsgInit = false;

    internal static ResourceManager TextResourceMgr(bool ForceInit = false)
    {
        lock (m_LockTextResourceMgr)
        {
            // After the first call, the method returns inside the lock with the cached manager,
            // which may be null, unless ForceInit clears it and forces a new scan; the steps after
            // the lock run only on such scans.
            if (m_MsgInit)
            {
                if (ForceInit == true)
                    m_TextResourceMgr = null;
                else
                    return m_TextResourceMgr;
            }
            m_MsgInit = true;

            if (m_TextResourceMgr == null)
            {
                // GetCallingAssembly is the assembly of the method that called TextResourceMgr;
                // only the first resource whose name ends in ".spitext.resources", compared
                // without case, is used.
                foreach (var res in Assembly.GetCallingAssembly().GetManifestResourceNames())
                {
                    if (res.ToLowerInvariant().EndsWith(".spitext.resources") == true)
                    {
                        // Strips the trailing ".resources" (10 characters) because ResourceManager
                        // takes the base name; "App.MelradexText.resources" becomes
                        // "App.MelradexText".
                        m_TextResourceMgr = new ResourceManager(res.Substring(0, res.Length - 10), Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }

        // When no resource was found, messages are switched off; otherwise a single lookup runs
        // through MELRADEX_Msg, which now receives the cached manager.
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
            // Reading this property runs TextResourceMgr, so a missing resource forces it to false
            // even after it was set to true.
            if (TextResourceMgr(false) == null)
                m_MELRADEX_MsgEnabled = false;
            return m_MELRADEX_MsgEnabled;
        }
        set { m_MELRADEX_MsgEnabled = value; }
    }

    internal static string MELRADEX_Msg(string Key)
    {
        string Result = null;

        try
        {
            var rm = TextResourceMgr(false);
            if (rm != null)
                Result = TextResourceMgr(false).GetString(Key);
            // A missing key yields "Undefined Msg: " plus the key, and so does every caught
            // exception below, so callers always get a non-null string.
            if (Result == null)
                Result = "Undefined Msg: " + Key;
            else
            {
                // The English wording is logged only when it differs from the localized text,
                // which puts the English original next to each translated message in the log.
                if (System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") == false && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive == true)
                {
                    string enMsg = rm.GetString(Key, m_EnglishCultureInfo);
                    if (enMsg != Result)
                        _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + enMsg.ToString(), true, true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            // Checked first because MELRADEX_AssertErrAttach uses the cMELRADEX property, which
            // would otherwise create the shared instance.
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            // A missing resource set turns off later messages through the MELRADEX_MsgEnabled
            // setter.
            MELRADEX_MsgEnabled = false;
            Result = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            Result = "Undefined Msg: " + Key;
        }

        return Result;
    }

    /// <summary>
    /// Works like the key overload but looks the key up in the given culture; the English
    /// comparison still uses en-US.
    /// </summary>
    internal static string MELRADEX_Msg(string Key, System.Globalization.CultureInfo CultureInfo)
    {
        string Result = null;

        try
        {
            var rm = TextResourceMgr(false);
            if (rm != null)
                Result = TextResourceMgr(false).GetString(Key, CultureInfo);
            if (Result == null)
                Result = "Undefined Msg: " + Key;
            else
            {
                if (System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") == false && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive == true)
                {
                    string enMsg = rm.GetString(Key, m_EnglishCultureInfo);
                    if (enMsg != Result)
                        _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + enMsg.ToString(), true, true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            MELRADEX_MsgEnabled = false;
            Result = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            Result = "Undefined Msg: " + Key;
        }

        return Result;
    }

    /// <summary>
    /// Looks up the message using its number as the key, then fills in Inserts. Text containing '{'
    /// goes through string.Format, so "Copied {0} of {1}" with "3" and "5" gives "Copied 3 of 5".
    /// Text without braces gets the inserts appended, so "Done" with "a" and "b" gives "Done a b".
    /// When the English text is fetched, it is filled the same way and then logged in finally.
    /// </summary>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
        string englishMsg = "";
        string Result = null;


        try
        {
            var rm = TextResourceMgr(false);
            if (rm != null)
            {
                Result = TextResourceMgr(false).GetString(MsgNumber.ToString());
            }
            if (Result == null)
            {
                Result = "Undefined Msg: " + MsgNumber.ToString();
            }
            else
            {
                if (System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") == false && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive == true)
                {
                    englishMsg = rm.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
                }
            }

            // Inserts are applied to the undefined text as well, so number 42 with inserts "a" and
            // "b" gives "Undefined Msg: 42 a b".
            if (Inserts.Length > 0)
            {
                if (Result.IndexOf('{') >= 0)
                {
                    Result = string.Format(Result, Inserts);
                    if (!string.IsNullOrWhiteSpace(englishMsg))
                        englishMsg = string.Format(englishMsg, Inserts);
                }
                else
                {
                    Result += " " + string.Join(" ", Inserts);
                    if (!string.IsNullOrWhiteSpace(englishMsg))
                        englishMsg += " " + string.Join(" ", Inserts);
                }
            }
        }
        catch (FormatException)
        {
            // string.Format throws when braces are not valid placeholders or an index goes beyond
            // Inserts; this fallback substitutes each {n} as plain text, one insert at a time.
            int Ndx = 0;
            string Suffix = "";
            string NewStr = null;

            foreach (string s in Inserts)
            {
                NewStr = Result.Replace("{" + Ndx.ToString() + "}", s);
                if (NewStr == Result)
                    Suffix += " " + NewStr;
                else
                    Result = NewStr;

                if (!string.IsNullOrWhiteSpace(englishMsg))
                {
                    NewStr = englishMsg.Replace("{" + Ndx.ToString() + "}", s);
                    if (NewStr == englishMsg)
                        Suffix += " " + NewStr;
                    else
                        englishMsg = NewStr;
                }
                Ndx++;
            }
            Result += Suffix;
            if (!string.IsNullOrWhiteSpace(englishMsg))
                englishMsg += Suffix;
        }
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            MELRADEX_MsgEnabled = false;
            Result = "Undefined Msg: " + MsgNumber.ToString();
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized == true)
                MELRADEX_AssertErrAttach(ex);
            Result = "Undefined Msg: " + MsgNumber.ToString();
        }
        finally
        {
            // Logging here covers both the normal path and the FormatException path; englishMsg
            // stays empty under an English UI culture or when logging is off, so nothing is logged
            // then.
            if (!string.IsNullOrWhiteSpace(englishMsg) && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive == true)
                _cMELRADEX.cMELRADEXLog.InsertMsg(englishMsg, true, true);
        }

        return Result;
    }

    /// <summary>
    /// Packs the first eight bytes of this assembly's public key token, most significant first,
    /// into a 64-bit value and compares it with Token; for example, bytes 01 02 03 04 05 06 07 08
    /// give 0x0102030405060708. A mismatch throws when RaiseError is true and returns false
    /// otherwise.
    /// </summary>
    internal static bool MELRADEX_MsgToken(UInt64 Token, bool RaiseError = true)
    {
        byte[] TokenBytes = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
        UInt64 NewToken = 0;
        for (int Ndx = 0; Ndx <= 7; Ndx++)
            NewToken = (NewToken << 8) | TokenBytes[Ndx];

        if (NewToken != Token)
        {
            if (RaiseError == true)
                throw new ApplicationException("Assembly has invalid signature. ");
            return false;
        }
        return true;
    }

    internal static string MELRADEX_ProductVersion()
    {
        string Result = null;
        try
        {
            // Text after the last '+' is cut, so "1.2.3+build" becomes "1.2.3"; a '+' at position
            // 0 is kept because Ndx must be above 0.
            Result = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly().Location).ProductVersion;
            System.Int32 Ndx = Result.LastIndexOf("+");
            if (Ndx > 0)
                Result = Result.Substring(0, Ndx);
        }
        catch (Exception ex)
        {
            // This can run while the cMELRADEX property is creating the instance, so the field is
            // used here to avoid re-entering creation.
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.ErrorNoAlert, MELRADEXBase.EventCategory.Program, ex, "");
            Result = "(Unknown)";
        }
        return Result;
    }

    /// <summary>
    /// Reads the file version of the executing assembly rather than the caller's, unlike
    /// MELRADEX_ProductVersion; on failure it returns an empty string.
    /// </summary>
    internal static string MELRADEX_AssemblyFileVersion()
    {
        try
        {
            return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception ex)
        {
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.ErrorNoAlert, MELRADEXBase.EventCategory.Program, ex, "");
            return "";
        }
    }
    /// <summary>
    /// Records the exception as a non-alerting program error and returns the thread's current
    /// exception object; a severity of Severe or higher first flushes buffered log lines on all
    /// threads. It goes through the cMELRADEX property, so it creates the shared instance if none
    /// exists.
    /// </summary>
    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, MELRADEXBase.EventSeverity.ErrorNoAlert, MELRADEXBase.EventCategory.Program, Exception, Suffix);
        var Result = cMELRADEX.MELRADEX_ThreadException;
        if (Result.EventSeverity >= MELRADEXBase.EventSeverity.Severe)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        return Result;
    }

    private static string _AppPath;
    public static string AppPath
    {
        get
        {
            // The path is cached once it is non-blank; a blank result is fetched again on the next
            // read.
            if (string.IsNullOrWhiteSpace(_AppPath) == true)
            {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                // In debug mode, the product ids listed here replace the real path with a fixed
                // install folder; any other id keeps the path from MELRADEX_GetAppPath.
                if (cMELRADEX.DebugMode == true)
                {
                    switch (cMELRADEX.MELRADEX_ProductId)
                    {
                        case MELRADEXBase.ProductIds.OnsiteWindows:
                        case MELRADEXBase.ProductIds.OnsiteMac:
                        case MELRADEXBase.ProductIds.OnsiteServer:
                            _AppPath = @"C:\Program Files (x86)\Example Vendor\SureSync MFT\";
                            break;
                        case MELRADEXBase.ProductIds.SureSyncWindows:
                        case MELRADEXBase.ProductIds.OnsiteServerGroupWorkstation:
                        case MELRADEXBase.ProductIds.SS9SGServer:
                        case MELRADEXBase.ProductIds.SureSyncLinux:
                        case MELRADEXBase.ProductIds.SureSyncUnix:
                            _AppPath = @"C:\Program Files (x86)\Example Vendor\SureSync 9\";
                            break;
                    }
                }
            }

            return _AppPath;
        }
    }
}
