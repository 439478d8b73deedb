using System;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

using MELRADEXException = LandaRia.MELRADEXException;

// ReSharper disable once CheckNamespace

internal static class MELRADEXBaseSource {
    // All shared modules must have a cMELRADEX property that points to the main MELRADEXBase instance.
    // ALL shared modules should have their own reference to cMELRADEX and refer to it as each of them is compiled.
    internal static LandaRia.MELRADEXBase cMELRADEX {
        get {
            // On first use without an assigned instance, a default one is created here. A later
            // non-null assignment is then ignored by the setter.
            if (_cMELRADEX == null)
                _cMELRADEX = new LandaRia.MELRADEXBase("MELRADEX", LandaRia.MELRADEXBase.ProductIds.None, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion());
            return _cMELRADEX;
        }
        set {
            // Only a first assignment or a reset to null replaces the instance. A later attempt to
            // swap in a different instance is logged with a stack trace and ignored, so every
            // module keeps sharing one MELRADEXBase.
            if (value == null || _cMELRADEX == null) /*TRACKINGCODESKIP*/
                _cMELRADEX = value;
            else if (ReferenceEquals(value, _cMELRADEX)) { /*ignore*/ }
            else _cMELRADEX.cMELRADEXLog.InsertMsg($"Attempt to change instance of MELRADEXBase from Instance={_cMELRADEX.InstanceId} to {value.InstanceId} ignored. "
               + Environment.NewLine + LandaRia.MELRADEXBase.StackTrace(true, 1));
        }
    }

    /// <summary>
    /// This reads the field rather than the property, so checking it never creates the default
    /// instance.
    /// </summary>
    internal static bool IsMELRADEXCommonInitialized {
        get {
            return _cMELRADEX != null;
        }
    }


    /// <summary>
    /// Searches the manifest resources of the calling assembly for one whose name ends in .spitext.resources
    ///   and creates a resource manager for it.
    /// </summary>
    internal static ResourceManager TextResourceMgr(bool ForceInit = false) {
        lock (m_LockTextResourceMgr) {
            if (m_MsgInit) {
                // ForceInit clears the cached manager so the manifest is searched again below.
                // Without it, an earlier result, null or not, is kept for good.
                if (ForceInit)
                    m_TextResourceMgr = null;
                else
                    return m_TextResourceMgr;
            }
            // The flag is set before the search so that later calls return the cached result,
            // including a null one, without scanning the manifest again.
            m_MsgInit = true;
            if (m_TextResourceMgr == null) {
                // GetCallingAssembly is the assembly that called this method, so the resource file
                // must be embedded in that caller's assembly.
                var sList = Assembly.GetCallingAssembly().GetManifestResourceNames();
                for (var I = 0; I < sList.Length; I++) {
                    var s = sList[I];
                    if (s.ToLowerInvariant().EndsWith(".spitext.resources")) {
                        // Stripping the last 10 characters removes ".resources", leaving the base
                        // name ResourceManager expects; for example "X.spitext.resources" becomes
                        // "X.spitext".
                        m_TextResourceMgr = new ResourceManager(s.Substring(0, s.Length - 10), Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }

        // This runs outside the lock and reads the shared field, so another thread's ForceInit can
        // change it between these lines.
        if (m_TextResourceMgr == null) /*TRACKINGCODESKIP*/
            MELRADEX_MsgEnabled = false;
        else
            MELRADEX_Msg("xlxll"); /*TRACKINGCODESKIP*/ // Preload the resource page containing the startup message

        return m_TextResourceMgr;
    }

    private static readonly object m_LockTextResourceMgr = new object();
    /// <summary>
    /// Globally settable flag which indicates whether MELRADEX_Msg text resources should be searched or whether
    /// just a blank string is returned instead.
    /// </summary>
    internal static bool MELRADEX_MsgEnabled {
        get {
            // Reading this property triggers TextResourceMgr. Once no text resources are found,
            // the flag stays false even if it is later set to true.
            if (TextResourceMgr() == null)
                m_MELRADEX_MsgEnabled = false;
            return m_MELRADEX_MsgEnabled;
        }
        set => m_MELRADEX_MsgEnabled = value;
    }
    private static bool m_MELRADEX_MsgEnabled = true;

    private static ResourceManager m_TextResourceMgr;
    private static bool m_MsgInit;
    // ReSharper disable InconsistentNaming

    /// <summary>
    /// //XXXXXX-Text message number constant named in the form MELRADEX_****_****
    /// //   where MELRADEX_ is the Common String prefix and **** is the current
    /// //   assembly encoding.
    /// //   MELRADEX_SPIX_**** are non track/include module constants.
    /// //   MELRADEX_TRKX_**** are system track/include module constants.
    /// //   MELRADEX_TRKC_**** are compare in module constants.
    /// //   MELRADEX_TRKE_**** are engine in module constants.
    /// //   MELRADEX_TRKP_**** are copy in module constants.
    /// //   MELRADEX_RPT**_**** are report in module constants.
    /// Smsg = common wide message
    /// Mmsg = module (EXE where present, DLL otherwise) in wide message
    /// </summary>
    internal static string MELRADEX_Msg(string Key) {
        string Msg;
        try {
            var xx = TextResourceMgr();
            Msg = xx == null ? null : xx.GetString(Key);
            // A missing key gives "Undefined Msg: " plus the key instead of null, so callers
            // always get a string.
            if (Msg == null) /*TRACKINGCODESKIP*/
                Msg = "Undefined Msg: " + Key;
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive) {
                // Attach to the log an equivalent english version of the message
                var xenglish = xx.GetString(Key, m_EnglishCultureInfo);
                if (xenglish != Msg) /*TRACKINGCODESKIP*/
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + xenglish);
            }
        }
        catch (MissingManifestResourceException ex) {
            // Error reporting goes through cMELRADEX, so it is done only when an instance already
            // exists, to avoid creating one while handling an error.
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex); /*TRACKINGCODESKIP*/
            // A missing manifest turns message lookup off for the whole process.
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex) {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }

    private static readonly System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");

    internal static string MELRADEX_Msg(string Key, CultureInfo CultureInfo) {
        string Msg;
        try {
            var xx = TextResourceMgr();
            Msg = xx == null ? null : xx.GetString(Key, CultureInfo);
            if (Msg == null) /*TRACKINGCODESKIP*/
                Msg = "Undefined Msg: " + Key;
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive) {
                // Attach to the log an equivalent english version of the message
                var xenglish = xx.GetString(Key, m_EnglishCultureInfo);
                if (xenglish != Msg) /*TRACKINGCODESKIP*/
                    _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + xenglish);
            }
        }
        catch (MissingManifestResourceException ex) {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex); /*TRACKINGCODESKIP*/
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + Key;
        }
        catch (Exception ex) {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            Msg = "Undefined Msg: " + Key;
        }
        return Msg;
    }

    /// <summary>
    /// //Smsg = common wide message
    /// //Mmsg = module (EXE where present, DLL otherwise) in wide message
    /// </summary>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts) {
        var xenglish = "";
        var Msg = "";
        try {
            var xx = TextResourceMgr();
            Msg = xx == null ? null : xx.GetString(MsgNumber.ToString());
            if (Msg == null)
                Msg = "Undefined Msg: " + MsgNumber;
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive) {
                // Attach to the log an equivalent english version of the message
                xenglish = xx.GetString(MsgNumber.ToString(), m_EnglishCultureInfo); /*TRACKINGCODESKIP*/
            }
            // Placeholders are filled with string.Format when the text contains "{". Otherwise the
            // inserts are appended, separated by spaces; for example, "Copied" with "a","b"
            // becomes "Copied a b".
            if (Inserts.Length > 0) {
                if (Msg.IndexOf('{') >= 0) {
                    Msg = string.Format(Msg, Inserts);
                    if (!string.IsNullOrWhiteSpace(xenglish)) /*TRACKINGCODESKIP*/
                        xenglish = string.Format(xenglish, Inserts);
                }
                else {
                    Msg = Msg + " " + string.Join(" ", Inserts);
                    if (!string.IsNullOrWhiteSpace(xenglish)) /*TRACKINGCODESKIP*/
                        xenglish = xenglish + " " + string.Join(" ", Inserts);
                }
            }
        }
        catch (FormatException) {
            // If the format is malformed, each "{n}" is replaced one by one, and any insert with
            // no matching placeholder is appended. For example, "x {0} {" with "a","b" gives "x a
            // { b".
            var istep = 0;
            var sappend = "";
            var sappendenglish = "";
            string sNmessage = null;
            foreach (var sInsert in Inserts) {
                sNmessage = Msg.Replace("{" + istep + "}", sInsert);
                if (sNmessage == Msg)
                    sappend = sappend + " " + sInsert;
                else
                    Msg = sNmessage;

                if (!string.IsNullOrWhiteSpace(xenglish)) {
                    sNmessage = xenglish.Replace("{" + istep + "}", sInsert);
                    if (sNmessage == xenglish)
                        sappendenglish = sappendenglish + " " + sInsert;
                    else
                        xenglish = sNmessage;
                }
                istep = istep + 1;
            }
            Msg = Msg + sappend;
            if (!string.IsNullOrWhiteSpace(xenglish)) /*TRACKINGCODESKIP*/
                xenglish = xenglish + sappendenglish;
        }
        catch (MissingManifestResourceException ex) {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            MELRADEX_MsgEnabled = false;
            Msg = "Undefined Msg: " + MsgNumber;
        }
        catch (Exception ex) {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            Msg = "Undefined Msg: " + MsgNumber;
        }
        finally {
            // The English copy is logged in finally so it is written whether formatting succeeded
            // or fell back.
            if (!string.IsNullOrWhiteSpace(xenglish) && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive) /*TRACKINGCODESKIP*/
                _cMELRADEX.cMELRADEXLog.InsertMsg(xenglish);
        }

        return Msg;
    }

    // ReSharper restore InconsistentNaming

    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true) {
        // Ensure that the token matches the public key token embedded into this assembly

        var tok = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
        // The eight token bytes are packed big-endian into one 64-bit value. For example, bytes 01
        // 02 03 04 05 06 07 08 become 0x0102030405060708. Token must be given in that same order.
        var ulngPubKeyToken = 0UL; // initialize to zero, not changing result when shifting zeroes right
        // This reads exactly eight bytes. An unsigned assembly has no token to index.
        for (var i = 0; i <= 7; i++) /*TRACKINGCODESKIP*/
            ulngPubKeyToken = (ulngPubKeyToken << 8) | tok[i]; // ulngPubKeyToken length 8 convention (64-bits)
        if (ulngPubKeyToken != Token) /*TRACKINGCODESKIP*/ {
            // When RaiseError is true, a mismatch throws instead of returning false.
            if (RaiseError)
                throw new ApplicationException("Assembly has invalid signature. ");
            return false;
        }
        return true;
    }

    internal static string MELRADEX_ProductVersion() {
        // Product version with any "+" suffix removed
        try {
            // This uses the calling assembly's file, while the file version below uses this
            // executing assembly.
            var x = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location).ProductVersion;
            // Only text after the last "+" is dropped. For example, "9.1.0+abc" becomes "9.1.0". A
            // "+" at index 0 leaves the string unchanged.
            var i = x.LastIndexOf("+"); /*TRACKINGCODESKIP*/
            if (i > 0)
                x = x.Substring(0, i);
            return x;
        }
        catch (Exception ex) {
            // Errors are attached only if an instance exists, because this method runs while the
            // default instance is being built.
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, LandaRia.MELRADEXBase.EventSeverity.Informational, 0, ex);
            return "(Unknown)";
        }
    }

    internal static string MELRADEX_AssemblyFileVersion() {
        try {
            return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception ex) {
            if (_cMELRADEX != null)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, LandaRia.MELRADEXBase.EventSeverity.Informational, 0, ex);
            return "";
        }
    }

    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "") {
        // Takes an exception and wraps like a shield and attaches MELRADEX information
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, LandaRia.MELRADEXBase.EventSeverity.Informational, 0, Exception, Suffix);
        var x = cMELRADEX.MELRADEX_ThreadException;
        // Buffered log lines from all threads are flushed for Error or worse, so the lines leading
        // up to a serious failure reach the log.
        if (x.EventSeverity >= LandaRia.MELRADEXBase.EventSeverity.Error)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        return x;
    }

    private static string _AppPath;
    public static string AppPath {
        get {
            // The path is cached after the first non-blank result. In debug mode a known product
            // id replaces it with a fixed install folder.
            if (string.IsNullOrWhiteSpace(_AppPath)) {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                if (cMELRADEX.DebugMode) {
                    switch (cMELRADEX.MELRADEX_ProductId) {
                        case LandaRia.MELRADEXBase.ProductIds.SPIA:
                        case LandaRia.MELRADEXBase.ProductIds.SPIABranded:
                        case LandaRia.MELRADEXBase.ProductIds.SPIAHubServer:
                            _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync MFT\";
                            break;
                        case LandaRia.MELRADEXBase.ProductIds.SPIC:
                        case LandaRia.MELRADEXBase.ProductIds.SPIE:
                        case LandaRia.MELRADEXBase.ProductIds.SPIP:
                        case LandaRia.MELRADEXBase.ProductIds.SPIS:
                        case LandaRia.MELRADEXBase.ProductIds.SPICL:
                            _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync 9\";
                            break;
                    }
                }
            }
            return _AppPath;
        }
    }

    private static LandaRia.MELRADEXBase _cMELRADEX = null;

}
