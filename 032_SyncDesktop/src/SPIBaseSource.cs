/*
 * Provides process-wide static helpers around one shared MELRADEXBase instance: lazy creation of
 * that instance, the application path, localized message lookup, an assembly key-token check,
 * version strings and error attachment. Message text comes from a ResourceManager that
 * TextResourceMgr finds once, under a lock, and then caches. The MELRADEX_Msg overloads read it on
 * every call. If no resource is found or the resource file is missing, messages are switched off
 * and callers get "Undefined Msg: " plus the key. For non-English UI cultures, when logging is
 * active, the English text is also fetched and written to the shared instance's log.
 */
using System;
using System.Windows.Input;
using System.Windows.Threading;

using System.Text;
using System.Resources;
using System.Reflection;

using LandaRia;
using GalbeTec;
using SyncCommonLib;
using System.Linq;

internal static class MELRADEXBaseSource
{
  /// <summary>
  /// Held only while TextResourceMgr does its one-time lookup; the cached manager is read and
  /// primed after the lock is released.
  /// </summary>
  private static readonly object m_LockTextResourceMgr = new object();


  /// <summary>
  /// Backing field for cMELRADEX; it stays null until first read or an explicit assignment.
  /// </summary>
  private static LandaRia.MELRADEXBase _cMELRADEX = null;
  internal static LandaRia.MELRADEXBase cMELRADEX
  {
    get {
      // Created on first read with the fixed name "SPI" and the two version helpers below. Those
      // helpers report failures through _cMELRADEX?. rather than the property, because the field
      // is still null while this constructor call is being built.
      if (_cMELRADEX == null) {
        try {
          _cMELRADEX = new LandaRia.MELRADEXBase("SPI", MELRADEXBase.ProductIds.Undefined, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), false, MELRADEXBase.MELRADEXProgramIds.Undefined);
        }
        catch {
          throw;
        }
      }

      return _cMELRADEX;
    }

    set {
      // Assigning null clears the instance, and any value is accepted while none exists. A
      // different instance offered while one is set is not applied; the attempt is only logged
      // with a stack trace.
      if (value == null || _cMELRADEX == null) {
        _cMELRADEX = value;
      } else if (value != _cMELRADEX) {
        _cMELRADEX.cMELRADEXLog.InsertMsg($"Attempt to change instance of {nameof(SPIBase)} from Instance={_cSPI.InstanceId.ToString()} to {value.InstanceId.ToString()} ignored. "
          + Environment.NewLine + MELRADEXBase.StackTrace(), true, true);
      }
    }
  }

  /// <summary>
  /// Tests the backing field instead of the property, so error and logging paths can check for the
  /// instance without creating one.
  /// </summary>
  internal static bool IsMELRADEXCommonInitialized {
    get {
      return (_cMELRADEX != null);
    }
  }

  /// <summary>
  /// Cleared when the text resource cannot be found or its file is missing; see the getter of
  /// MELRADEX_MsgEnabled.
  /// </summary>
  private static bool m_MELRADEX_MsgEnabled = true;
  /// <summary>
  /// Used only to fetch the English text of a key, so it can be compared with and logged beside the
  /// localized text.
  /// </summary>
  private static readonly System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");

  private static string _AppPath;
  public static string AppPath {
    get {
      // Computed once, and a whitespace value counts as unset. In debug mode the path is then
      // replaced by a fixed install folder chosen by product id; ids not listed keep the value
      // from MELRADEX_GetAppPath.
      if (string.IsNullOrWhiteSpace(_AppPath)) {
        _AppPath = cMELRADEX.MELRADEX_GetAppPath();
        if (cMELRADEX.DebugMode) {  //getting meta paths to get text files for debugging
          switch (cMELRADEX.MELRADEX_ProductId) {
            case MELRADEXBase.ProductIds.SyncDesktop:
            case MELRADEXBase.ProductIds.SyncComputerMFT:
            case MELRADEXBase.ProductIds.SyncServerMFT:
              _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync MFT\"; //ok if missing
              break;
            case MELRADEXBase.ProductIds.SyncServer:
            case MELRADEXBase.ProductIds.SyncRegistry:
            case MELRADEXBase.ProductIds.SyncServiceX:
            case MELRADEXBase.ProductIds.IISService:
            case MELRADEXBase.ProductIds.SyncServer_LicenseUploadTool:
              _AppPath = @"C:\Program Files (x86)\BravaDor\SureSync 9\";
              break;
          }
        }
      }

      return _AppPath;
    }
  }



  /// <summary>
  /// The getter forces the flag to false when no resource manager exists. Once a manager exists, it
  /// returns whatever value was last stored, including one set by a caller.
  /// </summary>
  internal static bool MELRADEX_MsgEnabled {
    get {
      if (TextResourceMgr(false) == null) { 
        m_MELRADEX_MsgEnabled = false;
      }

      return m_MELRADEX_MsgEnabled;
    }

    set {
      m_MELRADEX_MsgEnabled = value;
    }
  }

  internal static string MELRADEX_Msg(string Key)
  {
    string result = null;
    try {
      var localTextResourceMgr = TextResourceMgr(); //makes this method able to be called from multiple threads
      if (localTextResourceMgr != null) {
        result = TextResourceMgr().GetString(Key);
      }

      // Null here means there was no manager or the key has no entry, so key "Foo" gives
      // "Undefined Msg: Foo" instead of null.
      if (result == null) {
        result = "Undefined Msg: " + Key;
      } else {
        // Only cultures whose name does not start with "en-" compare against English, so "en-GB"
        // skips this check and "de-DE" runs it. A differing English text is logged only when the
        // shared instance exists and its log is active.
        if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) {
          if (IsMELRADEXCommonInitialized && cMELRADEX.cMELRADEXLog.LogIsActive) {
            var EnglishResult = localTextResourceMgr.GetString(Key, m_EnglishCultureInfo);
            if (EnglishResult != result) {  //log any misses for debugging
              _cMELRADEX.cMELRADEXLog.InsertMsg("SPI_Msg " + Key + "=" + EnglishResult.ToString(), true, true);
            }
          }
        }
      }
    }
    catch (MissingManifestResourceException Exception) {
      // A missing resource file turns messages off for later MsgEnabled reads, and the key
      // placeholder is returned. The error is attached only if the shared instance already exists,
      // so reporting never creates it.
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      MELRADEX_MsgEnabled = false;
      result = "Undefined Msg: " + Key;
    }
    catch (Exception Exception) {
      // Any other failure also returns the placeholder but leaves messages enabled.
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      result = "Undefined Msg: " + Key;
    }

    return result;

  }

  /// <summary>
  /// Same as the single-key overload, except the lookup uses the given culture. The English
  /// comparison is still gated by the current UI culture, not by the culture passed in.
  /// </summary>
  internal static string MELRADEX_Msg(string Key, System.Globalization.CultureInfo CultureInfo)
  {
    string result = null;
    try {
      var localTextResourceMgr = TextResourceMgr(); //makes thid method able to be called from multiple threads
      if (localTextResourceMgr != null) {
        result = TextResourceMgr().GetString(Key, CultureInfo);
      }

      if (result == null) {
        result = "Undefined Msg: " + Key;
      } else {
        if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) {
          if (IsMELRADEXCommonInitialized && cMELRADEX.cMELRADEXLog.LogIsActive) {
            var EnglishResult = localTextResourceMgr.GetString(Key, m_EnglishCultureInfo);
            if (EnglishResult != result) {  //log any misses for debugging
              _cMELRADEX.cMELRADEXLog.InsertMsg("SPI_Msg " + Key + "=" + EnglishResult.ToString(), true, true);
            }
          }
        }
      }
    }
    catch (MissingManifestResourceException Exception) {
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      MELRADEX_MsgEnabled = false;
      result = "Undefined Msg: " + Key;
    }
    catch (Exception Exception) {
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      result = "Undefined Msg: " + Key;
    }

    return result;

  }

  //used from older programs, changing to the newer Key version
  internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
  {
    // Collects the English text, with inserts applied, for non-English cultures; the finally block
    // writes it to the log.
    string LogMsg = "";
    string result = null;
    try {
      var localTextResourceMgr = TextResourceMgr(); //makes this method able to be called from multiple threads
      if (localTextResourceMgr != null) {
        result = TextResourceMgr().GetString(MsgNumber.ToString());
      }

      if (result == null) {
        result = "Undefined Msg: " + MsgNumber.ToString();
      } else {
        if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")) {
          if (IsMELRADEXCommonInitialized && cMELRADEX.cMELRADEXLog.LogIsActive) {
            LogMsg = localTextResourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
          }
        }
      }

      // With braces the inserts are formatted in, so "Copied {0} files" with ["5"] gives "Copied 5
      // files". Without braces they are appended with spaces, so "Done" with ["a","b"] gives "Done
      // a b". A null Inserts array fails here and ends in the general catch.
      if (Inserts.Length > 0) {
        if (result.IndexOf('{') >= 0) {
          result = string.Format(result, Inserts);
          if (!string.IsNullOrWhiteSpace(LogMsg)) {
            LogMsg = string.Format(LogMsg, Inserts);
          }
        } else {
          result = result + " " + string.Join(" ", Inserts);
          if (!string.IsNullOrWhiteSpace(LogMsg)) {
            LogMsg = LogMsg + " " + string.Join(" ", Inserts);
          }
        }
      }
    }
    catch (FormatException) {  //check to see if its just the wrong number of {} replacements.  If so just concat all items, we use to throw exceptions and crash if count did not match
      // Reached when the template names more placeholders than there are inserts. For example,
      // "{0} of {1}" with ["3"] makes string.Format throw. The loop then replaces {0}, giving "3
      // of {1}"; an insert whose own {i} is absent is appended at the end instead.
      int i = 0;//but some lower level packages don't use these anymore.
      string AppendValues = "";
      string LogAppendValues = "";
      string Replaced = null;
      foreach (string Insert in Inserts) {
        Replaced = result.Replace("{" + (i).ToString() + "}", Insert);
        if (Replaced == result) {  //couldn't find this one, just append to the end
          AppendValues += " " + Insert;
        } else {
          result = Replaced;
        }

        if (!string.IsNullOrWhiteSpace(LogMsg)) {
          Replaced = LogMsg.Replace("{" + (i).ToString() + "}", Insert);
          if (Replaced == LogMsg) {  //couldn't find this one, just append to the end
            LogAppendValues += " " + Insert;
          } else {
            LogMsg = Replaced;
          }
        }
        i++;
      }

      result += AppendValues;
      if (!string.IsNullOrWhiteSpace(LogMsg)) {
        LogMsg += LogAppendValues;
      }
    }
    catch (MissingManifestResourceException Exception) {
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      MELRADEX_MsgEnabled = false;
      result = "Undefined Msg: " + MsgNumber.ToString();
    }
    catch (Exception Exception) {
      if (IsMELRADEXCommonInitialized) {
        MELRADEX_AssertErrAttach(Exception);
      }

      result = "Undefined Msg: " + MsgNumber.ToString();
    }
    finally {
      // Runs after the fallback catches as well, so English text captured before a failure is
      // still logged if the log is active.
      if (!string.IsNullOrWhiteSpace(LogMsg)) {
        if (IsMELRADEXCommonInitialized && cMELRADEX.cMELRADEXLog.LogIsActive) {
          _cMELRADEX.cMELRADEXLog.InsertMsg(LogMsg, true, true);
        }
      }
    }

    return result;
  }  //internal static string SPI_Msg(int MsgNumber, params string[] Inserts) 

  /// <summary>
  /// Cached manager for the text resource. Null after a finished scan means no matching resource
  /// was found.
  /// </summary>
  private static System.Resources.ResourceManager m_TextResourceMgr;
  /// <summary>
  /// Set once a scan has run. A null result is then returned from the cache without rescanning
  /// unless ForceInit is passed.
  /// </summary>
  private static bool m_MsgInit;
  internal static System.Resources.ResourceManager TextResourceMgr(bool ForceInit = false)
  {
    lock (m_LockTextResourceMgr) {
      if (m_MsgInit) {
        if (ForceInit) {
          m_TextResourceMgr = null;
        } else {
          return m_TextResourceMgr;
        }
      }

      m_MsgInit = true;
      if (m_TextResourceMgr == null) {
        // Scans the calling assembly's manifest resource names for a case-insensitive
        // ".spitext.resources" suffix, and the first match wins.
        foreach (string Name in Assembly.GetCallingAssembly().GetManifestResourceNames()) {
          if (Name.ToLower().EndsWith(".spitext.resources")) {
            // Subtracting 10 removes the ".resources" suffix (10 characters), because
            // ResourceManager takes the base name. For example, "App.SPIText.resources" becomes
            // "App.SPIText".
            m_TextResourceMgr = new System.Resources.ResourceManager(Name.Substring(0, Name.Length - 10), System.Reflection.Assembly.GetCallingAssembly());
            break;
          }
        }
      }

    }

    // Runs outside the lock on every call, so a missing manager clears the message flag each time
    // it is asked for.
    if (m_TextResourceMgr == null) {
      MELRADEX_MsgEnabled = false;
    } else {
      // The nested lookup inside MELRADEX_Msg finds m_MsgInit already set and returns the cached
      // manager, so this does not recurse.
      MELRADEX_Msg("xlxll");  //first message will break, lets just let it go
    }

    return m_TextResourceMgr;
  }

  /// <summary>
  /// Packs the first 8 bytes of this assembly's public key token big-endian into one number, so
  /// bytes 01 02 … 08 give 0x0102030405060708. On a mismatch it throws if RaiseError is set and
  /// otherwise returns false.
  /// </summary>
  internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError=true)
  {
    byte[] PublicKeyToken = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
    ulong Value = 0;
    for (int i = 0; i < 8; i++) {
      Value = Value << 8 | PublicKeyToken[i];
    }

    if (Value != Token) {
      if (RaiseError) {
        throw new ApplicationException("Assembly has invalid signature. ");
      } else {
        return false;
      }
    } else {
      return true;
    }
  }

  /// <summary>
  /// Drops everything from the last "+" onward, so "9.1.2+abc" gives "9.1.2". Because the test is
  /// Index &gt; 0, a "+" in the first position is kept. Returns "(Unknown)" on failure.
  /// </summary>
  internal static string MELRADEX_ProductVersion()
  {
    try {
      string version = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly().Location).ProductVersion;
      int Index = version.LastIndexOf("+");
      if (Index > 0) {
        version = version.Substring(0, Index);  //remove build number, SureSync does not use
      }

      return version;
    }
    catch (Exception Exception) {
      _cMELRADEX?.MELRADEX_ErrAttach(0, "", false, -1, false,MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, Exception);
    }

    return "(Unknown)";
  }

  /// <summary>
  /// Reads the executing assembly's file version, while the product version reads the calling
  /// assembly's. Returns an empty string on failure.
  /// </summary>
  internal static string MELRADEX_AssemblyFileVersion()
  {
    try {
      return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion;
    }
    catch (Exception Exception) {
      _cMELRADEX?.MELRADEX_ErrAttach(0, "", false, -1, false,MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, Exception);
    }

    return "";
  }

  /// <summary>
  /// Records the exception on the shared instance, then reads back the thread exception it
  /// produced. At Error severity or higher, buffered log lines from all threads are flushed before
  /// that exception object is returned.
  /// </summary>
  internal static LandaRia.MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc="", string Suffix="")
  {
    MELRADEXBaseSource.cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false,MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, Exception, Suffix);

    MELRADEXException cSPIException = MELRADEXBaseSource.cMELRADEX.MELRADEX_ThreadException;
    if (cSPIException.EventSeverity >= MELRADEXBase.EventSeverity.Error) {
      cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
    }

    return cSPIException;
  }


}  //class SPIBaseSource
