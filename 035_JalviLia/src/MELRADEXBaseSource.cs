using LandaRia;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Resources;

// MELRADEXMsg.cs begin =====================================================================
internal static class MELRADEXBaseSource

{
    /// <summary>
    /// Runtime self-creating constructor for MELRADEXBase object so errors in development and application logic, which may occur before a MELRADEXBase object is explicitly calling constructed, can be logged.
    /// </summary>
    /// <value></value>
    /// <returns></returns>
    internal static MELRADEXBase cMELRADEX
    {
        // Lazily creates a general-purpose MELRADEXBase on first read, so errors raised before any
        // explicit construction still have somewhere to be logged.
        get
        {
            if (_cMELRADEX is null)
            {
                // Create a general purpose MELRADEXBase object so program errors will be attached, RTF logged, Event Logged, thrown or messaged-out by show messages.
                _cMELRADEX = new MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.MELRADEX, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion());
            }

            return _cMELRADEX;
        }
        set
        {
            // Assigning null always clears the instance, and a non-null value is taken only when
            // none exists yet. Replacing a live instance with a different one is refused and only
            // logged, with a stack trace.
            if (value is null || _cMELRADEX is null)
            {
                _cMELRADEX = value;
            }
            else
            {
                // Don't allow overwrite of a MELRADEXBase created some other way.
                if (value != _cMELRADEX)
                    _cMELRADEX.cMELRADEXLog.InsertMsg($"Attempt to change instance of MELRADEXBase from Instance={_cMELRADEX.InstanceId.ToString()} to {value.InstanceId.ToString()} ignored. " + Environment.NewLine + MELRADEXBase.StackTrace(true, 1), true);
            }
        }
    }

    /// <summary>
    /// Returns True if the MELRADEX_Common routines are operational.
    /// </summary>
    /// <value>Returns True if the MELRADEX_Common routines are operational, False if this MELRADEXBase has been disposed.</value>
    /// <returns>Returns True if the MELRADEX_Common routines are operational, False if this MELRADEXBase has been disposed.</returns>
    /// <remarks></remarks>
    internal static bool IsMELRADEXCommonInitialized
    {
        // A non-null instance is the only test. Once the instance is cleared, MELRADEX_Msg no
        // longer attaches its errors.
        get
        {
            // Small possibility of this being disposed on another thread after test for it here
            // which would cause the MELRADEX_Common code to behave unpredictably but it is unlikely
            // these routines are being called after a MELRADEXBase.Dispose() had been called.
            return _cMELRADEX is not null;
        }
    }


    /// <summary>
    /// Guards the resource lookup so concurrent first calls cannot each scan and build their own
    /// ResourceManager.
    /// </summary>
    private static readonly object m_LockTextResourceMgr = new object();
    private static ResourceManager m_TextResourceMgr = null;

    private static bool m_MsgInit = false;
    private static bool m_MELRADEX_MsgEnabled = true;
    private static readonly CultureInfo m_EnglishCultureInfo = new CultureInfo("en-US");

    /// <summary>
    /// Singleton initializer of ResourceManager for this Assembly to return Msg texts.
    /// </summary>
    /// <value></value>
    /// <returns>The ResourceManager for the calling assembly if a resource has been found, else Nothing if none found.</returns>
    internal static ResourceManager TextResourceMgr(bool ForceInit = false)
    {
        // Only the search and the cached-field update are locked. The enable flag and the probe
        // message below run outside the lock.
        lock (m_LockTextResourceMgr)
        {
            // ObjMELRADEXMessages.dll should have a reference to the MELRADEXBaseLib.dll to get complete messages from ObjMELRADEXMessages.dll.  It does for all use cases but 
            // standalone testing use.  So make this error message drop out for standalone use withough the MELRADEXBase.dll loaded.
            if (m_MsgInit)
            {
                // ForceInit drops the cached manager so the manifest is scanned again.
                if (ForceInit)
                {
                    m_TextResourceMgr = null;
                }
                else
                {
                    // Once initialized, the cached result is returned as is, including a null one.
                    // A failed search is therefore not retried unless ForceInit is passed.
                    return m_TextResourceMgr;
                }
            }

            // The flag is set before searching, so the nested MELRADEX_Msg call below gets the
            // cached manager instead of starting a second scan.
            m_MsgInit = true;
            if (m_TextResourceMgr == null)
            {
                // The resources are searched in whichever assembly called this method, not
                // necessarily this one.
                var resources = Assembly.GetCallingAssembly().GetManifestResourceNames();
                foreach (var tResourceName in resources)
                {
                    // Find any resource mgr named "????.MELRADEXTexts".
                    // If there is more than one such file in this assembly then use the first one found.
                    if (tResourceName.ToLowerInvariant().EndsWith(".spitext.resources"))
                    {
                        // Dropping the last 10 characters removes ".resources", which gives
                        // ResourceManager its base name. For example, "A.B.MelradexText.resources"
                        // becomes "A.B.MelradexText".
                        m_TextResourceMgr = new ResourceManager(tResourceName.Substring(0, tResourceName.Length - 10), Assembly.GetCallingAssembly());
                        break;
                    }
                }
            }
        }

        // With no text resource found, messages stay disabled until a later call finds one.
        if (m_TextResourceMgr == null)
        {
            m_MELRADEX_MsgEnabled = false;
        }
        else
        {
            // A probe lookup that runs the full MELRADEX_Msg path, including the English log line,
            // once a manager exists.
            MELRADEX_Msg("xlxll");
        }

        return m_TextResourceMgr;
    }

    /// <summary>
    /// Setting value for MELRADEX_Msgxxxxx() functions to return messages.
    /// </summary>
    /// <value></value>
    /// <returns></returns>
    /// <remarks></remarks>
    internal static bool MELRADEX_MsgEnabled
    {
        get
        {
            // Disable messages if no MELRADEXText.resource file exists with the required messages.
            if (TextResourceMgr() == null)
                m_MELRADEX_MsgEnabled = false;
            // The getter calls TextResourceMgr on every read, so a missing resource always forces
            // the flag to false, whatever was set before.
            return m_MELRADEX_MsgEnabled;
        }
        set
        {
            m_MELRADEX_MsgEnabled = value;
        }
    }

    /// <summary>
    /// Returns the message in the Messages.xml files with the given key string.
    /// </summary>
    /// <param name="Key">Any alpha or numeric string as the key.</param>
    /// <returns>Returns the string in the Messages.xmlfile with the given key; else, returns a non-zero length string if it is a numeric string that can be used as an error ID.</returns>
    /// <remarks>
    /// </remarks>
    internal static string MELRADEX_Msg(string Key)
    {
        // Callers always get a non-null string. A missing key or a failed lookup becomes
        // "Undefined Msg: " plus the key.
        string tMsg = null;
        try
        {
            ResourceManager tResourceMgr = TextResourceMgr();
            if (tResourceMgr is object)
            {
                // The lookup uses the current UI culture, with ResourceManager falling back to the
                // neutral resources.
                tMsg = TextResourceMgr().GetString(Key);
            }

            if (tMsg is null)
            {
                tMsg = "Undefined Msg: " + Key;
            }
            // Log English msg if Currently in a non-english culture.
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
            {
                if (_cMELRADEX is object && cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    string tEngMsg = tResourceMgr.GetString(Key, m_EnglishCultureInfo);
                    if (tEngMsg != tMsg)
                        _cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEX_Msg {Key}={tEngMsg.ToString()}", true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            // This misses the ContentHasMELRADEXText test for the MELRADEXText.resource file when using in this shared file.
            // But the exception properties are detailed in such cases anyway. Disable future attempts to use msgs.
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            // Going through the property means its getter rules apply on the next read. Message
            // lookup stays disabled from here on.
            MELRADEX_MsgEnabled = false;
            tMsg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            tMsg = "Undefined Msg: " + Key;
        }

        return tMsg;
    }

    /// <summary>
    /// Returns the message in the Messages.xml files with the given key string in the specified language.
    /// </summary>
    /// <param name="Key">Any alpha or numeric string as the key.</param>
    /// <param name="CultureInfo">Culture to look up the resource in.</param>
    /// <returns>Returns the string in the Messages.xmlfile with the given key; else, returns a non-zero length string if it is a numeric string that can be used as an error ID.</returns>
    /// <remarks>
    /// </remarks>
    internal static string MELRADEX_Msg(string Key, CultureInfo CultureInfo)
    {
        string tMsg = null;
        try
        {
            ResourceManager tResourceMgr = TextResourceMgr();
            if (tResourceMgr is object)
            {
                // Same as the key overload, but it looks up an explicit culture. The English log
                // comparison still uses the current UI culture, not the one passed in.
                tMsg = TextResourceMgr().GetString(Key, CultureInfo);
            }

            if (tMsg is null)
            {
                tMsg = "Undefined Msg: " + Key;
            }
            // Log English msg if Currently in a non-english culture.
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
            {
                if (_cMELRADEX is object && _cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    string tEngMsg = tResourceMgr.GetString(Key, m_EnglishCultureInfo);
                    if (tEngMsg != tMsg)
                        _cMELRADEX.cMELRADEXLog.InsertMsg($"MELRADEX_Msg {Key}={tEngMsg.ToString()}", true);
                }
            }
        }
        catch (MissingManifestResourceException ex)
        {
            // This misses the ContentHasMELRADEXText test for the MELRADEXText.resource file when using in this shared file.
            // But the exception properties are detailed in such cases anyway. Disable future attempts to use msgs.
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            MELRADEX_MsgEnabled = false;
            tMsg = "Undefined Msg: " + Key;
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            tMsg = "Undefined Msg: " + Key;
        }

        return tMsg;
    }

    /// <summary>
    /// Returns the message in the .resource file with the given key integer.
    /// </summary>
    /// <param name="MsgNumber">The key number in the .resource file.</param>
    /// <param name="Inserts">List of strings, one each for each insertion positions ({0}, {1}, etc.) in the msg sets, in sequence starting at {0}.</param>
    /// <returns>Returns the string in the Messages.xmlfile with the given key; else, returns a non-zero length string "Undefined Msg: ######" if it is not defined.</returns>
    /// <remarks>
    /// If more Inserts than are defined in the Msg are passed in then the extra are concatenated to the end of the msg.
    /// </remarks>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
        // English language version of msg if currently in a non-english culture.
        string tEngMsg = "";
        string tMsg = null;
        try
        {
            ResourceManager tResourceMgr = TextResourceMgr();
            if (tResourceMgr is object)
            {
                tMsg = TextResourceMgr().GetString(MsgNumber.ToString());
            }

            if (tMsg is null)
            {
                tMsg = "Undefined Msg: " + MsgNumber.ToString();
            }
            // Log English msg if Currently in a non-english culture.
            else if (!CultureInfo.CurrentUICulture.Name.StartsWith("en-"))
            {
                if (_cMELRADEX is object && _cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    tEngMsg = tResourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
                }
            }

            // Inserts are only applied when at least one is given. A text without '{' gets them
            // appended, separated by spaces. For example, "Done" with ["a","b"] becomes "Done a
            // b", while "Copied {0} files" with ["3"] becomes "Copied 3 files".
            if (Inserts.Length > 0)
            {
                // Use Format construct if the msg actually uses it.
                if (tMsg.IndexOf('{') >= 0)
                {
                    // string.Format throws FormatException when a placeholder index has no
                    // matching insert or the braces are malformed. The catch below handles that
                    // case.
                    tMsg = string.Format(tMsg, Inserts);
                    if (!string.IsNullOrWhiteSpace(tEngMsg))
                        tEngMsg = string.Format(tEngMsg, Inserts);
                }
                else
                {
                    tMsg += " " + string.Join(" ", Inserts);
                    if (!string.IsNullOrWhiteSpace(tEngMsg))
                        tEngMsg += " " + string.Join(" ", Inserts);
                }
            }
        }
        // Caller sent in extra parameters.
        catch (FormatException)
        {
            // Fallback for texts string.Format rejects: each "{i}" is replaced literally, in
            // order, so placeholders that do match still get filled.
            int i = 0;
            // Append any Extra Inserts.
            string tExtraInserts = "";
            string tExtraEngInserts = "";
            string tStr = null;
            foreach (string InsertStr in Inserts)
            {
                tStr = tMsg.Replace("{" + i.ToString() + "}", InsertStr);
                if (tStr == tMsg)
                    tExtraInserts += " " + InsertStr;
                else
                    tMsg = tStr;

                // The English text gets the same literal replacements so its log line matches the
                // localized message.
                if (!string.IsNullOrWhiteSpace(tEngMsg))
                {
                    tStr = tEngMsg.Replace("{" + i.ToString() + "}", InsertStr);
                    if (tStr == tEngMsg)
                        tExtraEngInserts += " " + InsertStr;
                    else
                        tEngMsg = tStr;
                }

                i += 1;
            }

            // The inserts that found no placeholder are appended to each text.
            tMsg += tExtraInserts;
            if (!string.IsNullOrWhiteSpace(tEngMsg))
                tEngMsg += tExtraEngInserts;
        }
        // This misses the ContentHasMELRADEXText test for the MELRADEXText.resource file when using in this shared file.
        // But the exception properties are detailed in such cases anyway. Disable future attempts to use msgs.
        catch (MissingManifestResourceException ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            MELRADEX_MsgEnabled = false;
            tMsg = "Undefined Msg: " + MsgNumber.ToString();
        }
        catch (Exception ex)
        {
            if (IsMELRADEXCommonInitialized)
                MELRADEX_AssertErrAttach(ex);
            tMsg = "Undefined Msg: " + MsgNumber.ToString();
        }
        finally
        {
            // Log English msg if Currently in a non-english culture.
            if (!string.IsNullOrWhiteSpace(tEngMsg))
            {
                if (_cMELRADEX is object && _cMELRADEX.cMELRADEXLog.LogIsActive)
                {
                    _cMELRADEX.cMELRADEXLog.InsertMsg(tEngMsg, true);
                }
            }
        }

        return tMsg;
    }

    /// <summary>
    /// Validate that the public key token of the executing assembly matches the known valid token.
    /// </summary>
    /// <param name="Token">The known valid token.</param>
    /// <param name="RaiseError">Throw an ApplicationException instead of returning False on a mismatch.</param>
    /// <returns>Returns True if the public key token matches the Token; else False.</returns>
    /// <remarks>Requirement 12.1 Add code to validate the token in each program to resist spoofing..</remarks>
    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
    {
        // Reads the token of the assembly that contains this code, not the caller's.
        var PublicKeyToken = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
        ulong tPKT = 0;
        // The byte array mutates with alternate assemblies so re-build the pk token as an
        // unsigned 64 bit int as a more efficient signature to validate.
        for (int ii = 0, loopTo = 7; ii <= loopTo; ii++)
            tPKT = tPKT << 8 | PublicKeyToken[ii];
        if (tPKT != Token)
        {
            // By default a mismatch throws. With RaiseError false it returns false.
            if (RaiseError)
                throw new ApplicationException("Assembly has invalid signature. ");
            return false;
        }

        return true;
    }

    /// <summary>
    /// Returns the product version of the calling assembly.
    /// </summary>
    /// <returns>Returns the product version of the calling assembly.</returns>
    /// <remarks>The same for all SurSync products and used by the MELRADEXCommonllb assembly only.</remarks>
    internal static string MELRADEX_ProductVersion()
    {
        string MELRADEXVersionMajor = "";

        try
        {
            // Uses the calling assembly's file and its informational ProductVersion.
            MELRADEXVersionMajor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly().Location).ProductVersion;
            // Get rid of the build number requiring weekly updates as '.' separation since it is unnecessary at present in the GUI and Bug Report outputs.
            int tI = MELRADEXVersionMajor.LastIndexOf("+");
            if (tI > 0)
                MELRADEXVersionMajor = MELRADEXVersionMajor.Substring(0, tI);
        }
        catch (Exception ex)
        {
            // Failures are attached only when an instance already exists. This method also runs
            // while cMELRADEX is first being created, and reading cMELRADEX here would recurse.
            if (_cMELRADEX is object)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, ex);
            // Any failure yields the fixed text "(Unknown)".
            MELRADEXVersionMajor = "(Unknown)";
        }

        return MELRADEXVersionMajor;
    }

    /// <summary>
    /// Returns the file version of the executing assembly.
    /// </summary>
    /// <returns>Returns the file version of the executing assembly.</returns>
    /// <remarks>The same for all SurSync products and used by the MELRADEXCommonllb assembly only.</remarks>
    internal static string MELRADEX_AssemblyFileVersion()
    {
        string MELRADEXVersionMajor;
        try
        {
            // Unlike MELRADEX_ProductVersion, this reads the executing assembly, so it reports
            // this library's file version.
            MELRADEXVersionMajor = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        catch (Exception ex)
        {
            if (_cMELRADEX is object)
                _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, ex);
            // A failure yields an empty string, not "(Unknown)".
            MELRADEXVersionMajor = "";
        }

        return MELRADEXVersionMajor;
    }

    /// <summary>
    /// Simplifier routine that call .MELRADEX_ErrAttach() with Exception, attaches it for use with .MELRADEX_AssertWarning() and fixes/reports/tracks the Exception as a debug assertion..
    /// </summary>
    /// <param name="Exception"></param>
    internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {
        // Reads cMELRADEX, so calling this creates the shared instance if it does not exist yet.
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, MELRADEXBase.EventSeverity.Information, MELRADEXBase.EventCategory.GenericText, Exception, Suffix);


        // If this is severe enough then flush to the debug log it nowaiting for the batching wait, slightly delaying the task execution which would be none what is wanted for a severe error.
        MELRADEXException ex = cMELRADEX.MELRADEX_ThreadException;
        // Error or worse flushes buffered log lines for all threads immediately instead of waiting
        // for the batch.
        if (ex.EventSeverity >= MELRADEXBase.EventSeverity.Error)
            cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        return (MELRADEXException)ex;
    }

    /// <summary>
    /// Get/Set the overriden folder for apps that are in use .
    /// </summary>
    /// <returns>The full, rooted path to the application's executable file.</returns>
    /// <remarks>Same code in MELRADEXReports.cs.</remarks>
    public static string AppPath
    {
        get
        {
            // The path is computed once and cached. An empty or whitespace result is recomputed on
            // the next read.
            if (string.IsNullOrWhiteSpace(_AppPath))
            {
                _AppPath = cMELRADEX.MELRADEX_GetAppPath();
                // In DebugMode, some product ids replace the computed path with a fixed install
                // folder. Lib, MELRADEX, the Common products and unlisted ids keep the computed
                // path.
                if (cMELRADEX.DebugMode)
                {
                    switch (cMELRADEX.MELRADEX_ProductId)
                    {
                        case MELRADEXBase.ProductIds.Lib:
                        case MELRADEXBase.ProductIds.MELRADEX:
                            {
                                break;
                            }

                        case MELRADEXBase.ProductIds.MELRADEXCommonDesktop:
                        case MELRADEXBase.ProductIds.MELRADEXCommonWeb:
                            {
                                break;
                            }

                        case MELRADEXBase.ProductIds.TaskManager:
                        case MELRADEXBase.ProductIds.TaskScheduler:
                        case MELRADEXBase.ProductIds.TaskMonitor:
                        case MELRADEXBase.ProductIds.ThroughAgent:
                        case MELRADEXBase.ProductIds.Reports:
                            {
                                _AppPath = @"C:\Program Files (x86)\ExampleVendor\SureSync 9\";
                                break;
                            }

                        case MELRADEXBase.ProductIds.MFTClientW:
                        case MELRADEXBase.ProductIds.MFTServerW:
                        case MELRADEXBase.ProductIds.MFTClientN:
                            {
                                _AppPath = @"C:\Program Files (x86)\ExampleVendor\SureSync MFT\";
                                break;
                            }

                        default:
                            {
                                break;
                            }
                    }
                }
            }

            return _AppPath;
        }
    }
    private static string _AppPath;
    private static MELRADEXBase _cMELRADEX = null;
}
// MELRADEXMsg.cs end =====================================================================
