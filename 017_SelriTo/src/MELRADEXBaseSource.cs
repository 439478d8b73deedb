/*
 * Keeps one MELRADEXBase for the whole process and supplies localised message text plus version
 * and path helpers built on it. Callers are meant to assign cMELRADEX early; otherwise the first
 * read constructs a default instance. That default takes its arguments from
 * MELRADEX_ProductVersion and MELRADEX_AssemblyFileVersion, which is why those two check the field
 * directly. Message lookups locate one embedded text resource once and return "Undefined Msg: "
 * plus the key when the text is missing. When the UI culture isn't English and the shared log is
 * active, they also log the English text. Errors during lookups are attached only when an instance
 * already exists, so lookups do not create one.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.Text;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using ValriRiaLib;
using SPIComServiceSetLib;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;

/// <summary>
/// Process-wide holder for the shared MELRADEXBase, localised message lookup and version helpers.
/// Most members go through cMELRADEX, so reading it before any caller assigns an instance creates a
/// default one.
/// </summary>
internal static class MELRADEXBaseSource
{
    private static MELRADEXBase _cMELRADEX = null;

    // MELRADEXBase instance common to all threads of process
    internal static MELRADEXBase cMELRADEX
    {
        // Synchronized on a static accessor locks on the type, so this getter, the setter and the
        // other synchronized accessors here run one at a time, and only one default instance can
        // be built.
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.Synchronized)]
        get
        {
            // This is set when the program is loaded and immediately before any other use of MELRADEXClass.
            // Nevertheless, thread protection has been ensured
            if (_cMELRADEX == null)
            {
                _cMELRADEX = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.Empty, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false, MELRADEXBase.MELRADEXProgramIds.Empty);
            }
            return _cMELRADEX;
        }

        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.Synchronized)]
        set
        {
            // A null always clears the field, and the first non-null value is stored. After that,
            // assigning the same instance does nothing, and a different instance is logged with a
            // stack trace and ignored, so only a null assignment makes room for a replacement.
            if (value == null || _cMELRADEX == null)
            {
                _cMELRADEX = value;
            }
            else if (value != _cMELRADEX)
            {
                _cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of MELRADEXBase from Instance={0} to {1} ignored. ", _cMELRADEX.InstanceId.ToString(), value.InstanceId.ToString()) + Environment.NewLine + MELRADEXBase.StackTrace(true), true, true);
            }
        }
    }

    /// <summary>
    /// Reads the field directly, so checking never creates the default instance the way the
    /// cMELRADEX getter would.
    /// </summary>
    internal static bool IsMELRADEXCommonInitialized
    {
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.Synchronized)]
        get
        {
            return _cMELRADEX != null;
        }
    }

    // resource files for messages - texts and help

    private static System.Resources.ResourceManager m_TextResourceMgr;
    private static readonly object m_LockTextResourceMgr = new object();
    private static bool m_MsgInit;


    // return non-null if language resource exists

    internal static System.Resources.ResourceManager TextResourceMgr(bool ForceInit = false)
    {
        // The lock and m_MsgInit make the resource search run once. Later calls return the cached
        // result, even a null one, unless ForceInit clears it and searches again.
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
                // Searches the calling assembly's embedded resources and takes the first whose
                // name ends in ".spitext.resources", ignoring case.
                foreach (string rName in System.Reflection.Assembly.GetCallingAssembly().GetManifestResourceNames())
                {
                    if (rName.ToLower().EndsWith(".spitext.resources"))
                    {
                        // ResourceManager wants the base name, so the 10-character ".resources"
                        // suffix is cut off; "A.MelradexText.resources" becomes "A.MelradexText".
                        m_TextResourceMgr = new ResourceManager(rName.Substring(0, rName.Length - 10), System.Reflection.Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }

        // Runs outside the lock. With no resource, messages are marked disabled. Otherwise one
        // lookup is made and its text discarded, so a MissingManifestResourceException at this
        // point turns MELRADEX_MsgEnabled off inside MELRADEX_Msg. That nested call finds
        // m_MsgInit already set and returns the cached manager, so it does not recurse further.
        if (m_TextResourceMgr == null)
        {
            MELRADEX_MsgEnabled = false;
        }
        else
        {
            MELRADEX_Msg("xlxll");
        }
        return m_TextResourceMgr;
    }

    private static bool m_MELRADEX_MsgEnabled = true;
    internal static bool MELRADEX_MsgEnabled
    {
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.Synchronized)]
        get
        {
            // Returns false whenever no text resource was found, and the stored flag otherwise.
            // The flag is turned off after a MissingManifestResourceException in MELRADEX_Msg, and
            // nothing in this class sets it back to true.
            if (TextResourceMgr() == null)
            {
                m_MELRADEX_MsgEnabled = false;
            }
            return m_MELRADEX_MsgEnabled;
        }

        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.Synchronized)]
        set
        {
            m_MELRADEX_MsgEnabled = value;
        }
    }

    /// <summary>
    /// Used only to fetch English text for the log, whatever the current UI culture is.
    /// </summary>
    private static readonly System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");
    /// <summary>
    /// Looks Key up in the current UI culture. If the text exists, the culture name doesn't start
    /// with "en-" and the log is active, the English text is logged when it differs; under "de-DE"
    /// the entry reads "MELRADEX_Msg &lt;key&gt;=&lt;English text&gt;". Any failure returns
    /// "Undefined Msg: " plus the key instead of throwing.
    /// </summary>
    internal static string MELRADEX_Msg(string Key)
    {
        string Msg = null;

        try
        {
            if (TextResourceMgr() != null)
            {
                Msg = TextResourceMgr().GetString(Key);
            }

            if (Msg == null)
            {
                Msg = "Undefined Msg: " + Key;
            }
            else if (!(System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) && _cMELRADEX != null)
            {
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    string MsgEng = TextResourceMgr().GetString(Key, m_EnglishCultureInfo);
                    if (MsgEng != Msg)
                    {
                        _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + MsgEng.ToString(), true, true);
                    }
                }
            }
        }
        catch (MissingManifestResourceException e)
        {
            // An error is attached only when the shared instance already exists.
            // MELRADEX_AssertErrAttach goes through cMELRADEX and would otherwise create the
            // default instance as a side effect.
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(e);
            }
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception e)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(e);
            }
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }


    /// <summary>
    /// Works like the single-argument overload but fetches the text for the given culture. Whether
    /// English text is logged still depends on the current UI culture, not on the CultureInfo
    /// argument.
    /// </summary>
    internal static string MELRADEX_Msg(string Key, System.Globalization.CultureInfo CultureInfo)
    {
        string Msg = null;

        try
        {
            if (TextResourceMgr() != null)
            {
                Msg = TextResourceMgr().GetString(Key, CultureInfo);
            }

            if (Msg == null)
            {
                Msg = "Undefined Msg: " + Key;
            }
            else if (!(System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) && _cMELRADEX != null)
            {
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    string MsgEng = TextResourceMgr().GetString(Key, m_EnglishCultureInfo);
                    if (MsgEng != Msg)
                    {
                        _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + MsgEng.ToString(), true, true);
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
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception e)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(e);
            }
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }

    /// <summary>
    /// Looks up the text under the number's decimal string. With no inserts the raw text is
    /// returned, so callers can format it themselves. With inserts, text containing '{' goes
    /// through string.Format, and other text gets the inserts appended with single spaces, so
    /// "Failed" with "a" and "b" becomes "Failed a b".
    /// </summary>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
        string Eng = "";
        string Msg = null;

        try
        {
            if (TextResourceMgr() != null)
            {
                Msg = TextResourceMgr().GetString(MsgNumber.ToString());
            }
            if (Msg == null)
            {
                Msg = "Undefined Msg: " + MsgNumber.ToString();
            }
            else if (!(System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) && _cMELRADEX != null)
            {
                if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    // Eng is filled only under a non-English UI culture with an existing instance
                    // and an active log. It receives the same inserts as Msg and is logged in the
                    // finally block.
                    Eng = TextResourceMgr().GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
                }
            }

            if (Inserts.Length > 0)
            {
                if (Msg.IndexOf('{') >= 0)
                {
                    Msg = string.Format(Msg, Inserts);
                    if (!String.IsNullOrWhiteSpace(Eng))
                    {
                        Eng = string.Format(Eng, Inserts);
                    }
                }
                else
                {
                    Msg += " " + string.Join(" ", Inserts);
                    if (!String.IsNullOrWhiteSpace(Eng))
                    {
                        Eng += " " + string.Join(" ", Inserts);
                    }
                }
            }
        }
        catch (FormatException)
        {
            // Reached when string.Format rejects the text. Each "{n}" is then replaced by plain
            // substitution with the nth insert, so "Copy {0} {x}" with "a" becomes "Copy a {x}".
            int I = 0;
            string Tail = "";
            string Result = null;

            foreach (string InsertText in Inserts)
            {
                Result = Msg.Replace("{" + I.ToString() + "}", InsertText);
                if (Result == Msg)
                {
                    Tail += " " + Result;
                }
                else
                {
                    Msg = Result;
                }
                if (!String.IsNullOrWhiteSpace(Eng))
                {
                    Result = Eng.Replace("{" + I.ToString() + "}", InsertText);
                    if (Result == Eng)
                    {
                        Tail += " " + Result;
                    }
                    else
                    {
                        Eng = Result;
                    }
                }
                I += 1;
            }

            Msg += Tail;
            if (!String.IsNullOrWhiteSpace(Eng))
            {
                Eng += Tail;
            }
        }
        catch (MissingManifestResourceException e)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(e);
            }
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        catch (Exception e)
        {
            if (IsMELRADEXCommonInitialized)
            {
                MELRADEX_AssertErrAttach(e);
            }
            Msg = "Undefined Msg: " + MsgNumber.ToString();
        }
        finally
        {
            // Runs on every path, including the catch blocks, so any English text that was fetched
            // is logged once, with the inserts applied to it.
            if (!String.IsNullOrWhiteSpace(Eng) && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
            {
                _cMELRADEX.cMELRADEXLog.InsertMsg(Eng, true, true);
            }
        }

        return Msg;
    }

    // compares the 8-byte .NET public key token of the executing assembly
    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
    {
        byte[] b = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();

        ulong bt = 0;
        // The eight token bytes are packed big-endian, first byte highest, so bytes 01 02 03 04 05
        // 06 07 08 give 0x0102030405060708. A mismatch throws ApplicationException unless
        // RaiseError is false, in which case the method returns false.
        for (int i = 0; i <= 7; i += 1)
        {
            bt = bt << 8 | (UInt16)b[i];
        }
        if (bt != Token)
        {
            if (RaiseError)
            {
                throw new ApplicationException("Assembly has invalid signature. ");
            }
            else
            {
                return false;
            }
        }
        return true;
    }

    internal static string MELRADEX_ProductVersion()
    {
        string ProVer;
        try
        {
            // Reads the product version of the calling assembly's file and cuts everything from
            // the last '+', so "9.1.2+abc" becomes "9.1.2". A '+' at index 0 stays, because only I
            // > 0 trims. Any failure yields "(Unknown)".
            ProVer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly().Location).ProductVersion;
            int I = ProVer.LastIndexOf("+");
            if (I > 0) // remove +3664d5ab2445464c6928680e6eddd6ccfd0f19ba
            {
                ProVer = ProVer.Substring(0, I);
            }
        }
        catch (Exception e)
        {
            // This runs while the cMELRADEX getter is constructing the default instance. Going
            // through the getter here would recurse, so the field is checked instead.
            if (_cMELRADEX != null)
            {
                _cMELRADEX.MELRADEX_ErrAttach(Desc: "", NoConsoleThreadExit: false, LogErrLevel: -1, ThrowException: false,
                         Exception: e, Suffix: "");
            }
            ProVer = "(Unknown)";
        }
        return ProVer;
    }

    /// <summary>
    /// Retrieves the .NET Assembly's File Version.
    /// </summary>
    /// <returns>The file version, or an empty string when it cannot be read.</returns>
    internal static string MELRADEX_AssemblyFileVersion()
    {
        try
        {
            // Uses the executing assembly, whereas MELRADEX_ProductVersion uses the calling one.
            // Errors are attached only through the field, because this method also runs inside the
            // cMELRADEX getter.
            return FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception e)
        {
            if (_cMELRADEX != null)
            {
                _cMELRADEX.MELRADEX_ErrAttach(Desc: "", NoConsoleThreadExit: false, LogErrLevel: -1, ThrowException: false, Exception: e, Suffix: "");
            }
            return "";
        }
    }



    // Save an exception and its log file for trouble shooting

    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {

        // Records the exception on the shared instance without throwing and returns the thread
        // exception it produced. This goes through cMELRADEX, so it can create the default
        // instance.
        cMELRADEX.MELRADEX_ErrAttach(Desc: Desc, ThrowException: false, Exception: Exception, Suffix: Suffix);
        MELRADEXException MELRADEX_AssertErrAttachReturn2863 = cMELRADEX.MELRADEX_ThreadException;

        // Failure or worse also flushes buffered log lines from all threads, so the log holds
        // everything written before the error.
        if (MELRADEX_AssertErrAttachReturn2863.EventSeverity >= MELRADEXBase.EventSeverity.Failure)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads(); // obtain full log for a major error

        return MELRADEX_AssertErrAttachReturn2863;
    }




    private static string _AppPath;

    // AppPath is the default directory to use for logs, certs, and config files.
    public static string AppPath
    {
        get
        {
            // Computed on first read and cached while non-blank. In DebugMode, product ids in the
            // two listed groups replace the path with a fixed install folder per group, and other
            // ids keep the MELRADEX_GetAppPath result. DebugMode is checked only here, so setting
            // it after the first read leaves the cached path unchanged.
            if (string.IsNullOrWhiteSpace(_AppPath))
            {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                if (cMELRADEX.DebugMode)
                {
                    switch (cMELRADEX.MELRADEX_ProductId)
                    {
                        case MELRADEXBase.ProductIds.SureSyncWinMFT1:
                        case MELRADEXBase.ProductIds.SureSyncWinMFT2:
                        case MELRADEXBase.ProductIds.SureSyncWinMFTAgent:
                            _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync MFT\";
                            break;
                        case MELRADEXBase.ProductIds.SureSyncWin:
                        case MELRADEXBase.ProductIds.MirrorSyncWin:
                        case MELRADEXBase.ProductIds.ReplicatePath:
                        case MELRADEXBase.ProductIds.RealTimeSyncWin:
                        case MELRADEXBase.ProductIds.SureSyncWinAgent:
                            _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync 9\";
                            break;
                    }
                }
            }
            return _AppPath;
        }
    }

}
