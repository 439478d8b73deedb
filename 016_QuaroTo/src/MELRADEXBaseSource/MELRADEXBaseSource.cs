using System;
using System.Reflection;
using ValriRiaLib;
using LandaRia;
using System.Resources;
using System.Diagnostics;

namespace MELRADEXBaseSource
{
  internal static class MELRADEXBaseSource
  {
    private static readonly object m_LockTextResourceMgr = new object();
    private static ResourceManager m_TextResourceMgr;
    private static bool m_MsgInit;
    private static MELRADEXBase _cMELRADEX = null;

    internal static MELRADEXBase cMELRADEX
    {
      get
      {
        // Created lazily on first use. Its version strings come from the two version helpers
        // below.
        if (_cMELRADEX == null)
          _cMELRADEX = new MELRADEXBase("MELRADEX", 0U, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion());
        return _cMELRADEX;
      }
      set
      {
        // A null value clears the instance, and the first assignment is always taken. After that,
        // a different instance is never swapped in; the attempt is only logged with a stack trace.
        if (value == null || _cMELRADEX == null)
        {
          _cMELRADEX = value;
        }
        else
        {
          if (value == _cMELRADEX)
            return;
          MELRADEXLog cMelradexLog = _cMELRADEX.cMELRADEXLog;
          Guid instanceId = _cMELRADEX.InstanceId;
          string oldInstanceId = instanceId.ToString();
          instanceId = value.InstanceId;
          string str = string.Format("Attempt to change instance of MELRADEXBase from Instance={0} to {1} ignored. ", oldInstanceId, instanceId.ToString()) + Environment.NewLine + MELRADEXBase.StackTrace(true);
          cMelradexLog.InsertMsg(str, true);
        }
      }
    }

    internal static bool IsMELRADEXCommonInitialized
    {
      get { return _cMELRADEX != null; }
    }
    /// <summary> If not yet initialized, discover text resource file and initialize manager.
    /// If still not found, MELRADEX_MsgEnabled is set to False. </summary>
    /// <returns>Resource text manager or Nothing. </returns>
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
        // Set before the search so a failed lookup is not repeated on every call. Only ForceInit
        // triggers a new search.
        m_MsgInit = true;

        if (m_TextResourceMgr == null)
        {
          // Searches the caller's assembly, not this one, so the resource file must be embedded in
          // whichever assembly calls in. The first name ending in ".spitext.resources" wins.
          foreach (string fn in Assembly.GetCallingAssembly().GetManifestResourceNames())
          {
            if (fn.ToLower().EndsWith(".spitext.resources"))
            {
              // Strips the trailing ".resources" (10 characters) because ResourceManager wants the
              // base name, e.g. "App.MelradexText.resources" becomes "App.MelradexText".
              m_TextResourceMgr = new ResourceManager(fn.Substring(0, (fn.Length - 10)), Assembly.GetCallingAssembly());
              break;
            }
          }
        }
      }

      // This runs outside the lock. The MELRADEX_Msg call below re-enters TextResourceMgr, which
      // now returns the cached manager because m_MsgInit is already true, so it does not loop.
      if (m_TextResourceMgr == null)
        MELRADEX_MsgEnabled = false;
      else
        MELRADEX_Msg("xlxll");

      return m_TextResourceMgr;
    }   // TextResourceMgr

    private static bool m_MELRADEX_MsgEnabled = true;
    /// <summary> Indicate if resource text is loaded for Msg looksups. </summary>
    internal static bool MELRADEX_MsgEnabled
    {
      get
      {
        // Reading this property forces resource discovery, and a failed discovery pins it to
        // false.
        if (TextResourceMgr() == null)
        {
          m_MELRADEX_MsgEnabled = false;
        }
        return m_MELRADEX_MsgEnabled;
      }
      set { m_MELRADEX_MsgEnabled = value; }
    }

    private static readonly System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");

    /// <summary> Retrieve a text message corresponding to given Key. </summary>
    /// <param name="Key">Message Key. </param>
    /// <returns> Message text. If not found, "Undefined Msg: " + Key is returned. </returns>
    internal static string MELRADEX_Msg(string Key)
    {
      string outString = null;
      string EnglishString = null;

      try
      {
        ResourceManager RsrcMgr = TextResourceMgr();
        if (RsrcMgr != null)
        {
          outString = TextResourceMgr().GetString(Key);
        }

        if (outString == null)
        {
          outString = "Undefined Msg: " + Key;
        }
        else if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          //Debug assist:  In logging, echo english translation
          //  However, don't save so if Debug/Logging is turned on, it will have
          //  Both English and UI language
          EnglishString = RsrcMgr.GetString(Key, m_EnglishCultureInfo);
          if (EnglishString != outString)
          {
            _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + EnglishString.ToString());
          }
        }

      }
      catch (MissingManifestResourceException eManifest)
      {
        // Checked first because MELRADEX_AssertErrAttach goes through cMELRADEX, which would
        // otherwise create the base object just to report this error.
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eManifest);
        // A missing resource file turns message lookups off. Other exceptions only give the
        // fallback text.
        MELRADEX_MsgEnabled = false;
        outString = "Undefined Msg: " + Key;
      }
      catch (Exception eOther)
      {
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eOther);
        outString = "Undefined Msg: " + Key;
      }

      return outString;
    }   // MELRADEX_Msg ( Key )


    /// <summary> Retrieve a text message corresponding to given Key. </summary>
    /// <param name="Key">Message Key. </param>
    /// <returns> Message text. If not found, "Undefined Msg: " + Key is returned. </returns>
    internal static string MELRADEX_Msg(string Key, System.Globalization.CultureInfo CultureInfo)
    {
      string outString = null;
      string EnglishString = null;

      try
      {
        ResourceManager RsrcMgr = TextResourceMgr();
        if (RsrcMgr != null)
        {
          outString = TextResourceMgr().GetString(Key, CultureInfo);
        }

        if (outString == null)
        {
          outString = "Undefined Msg: " + Key;
        }
        else if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") && _cMELRADEX != null && _cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          //Debug assist:  In logging, echo english translation
          //  However, don't save so if Debug/Logging is turned on, it will have
          //  Both English and UI language
          EnglishString = RsrcMgr.GetString(Key, m_EnglishCultureInfo);
          if (EnglishString != outString)
          {
            _cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEX_Msg " + Key + "=" + EnglishString.ToString());
          }
        }
      }
      catch (MissingManifestResourceException eManifest)
      {
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eManifest);
        MELRADEX_MsgEnabled = false;
        outString = "Undefined Msg: " + Key;
      }
      catch (Exception eOther)
      {
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eOther);
        outString = "Undefined Msg: " + Key;
      }

      return outString;
    }   // MELRADEX_Msg ( Key )

    /// <summary> Retrieve a text message corresponding to given number. </summary>
    /// <param name="MsgNumber">Resource text MsgNumber (key). </param>
    /// <param name="Inserts">Values replacing the imbedded {0..9} of the message text. </param>
    /// <returns> Message text with imbedded {0..9} replaced by corresponding Inserts.
    /// If not found, "Undefined Msg: " + MsgNumber is returned. </returns>
    internal static string MELRADEX_Msg(int MsgNumber, params string[] Inserts)
    {
      string outMsg = null;
      String outMsgEnglish = "";
      try
      {
        ResourceManager RsrcMgr = TextResourceMgr();
        if (RsrcMgr != null)
        {
          outMsg = TextResourceMgr().GetString(MsgNumber.ToString());
        }

        // When the key is missing, outMsgEnglish stays empty, so nothing is echoed and the inserts
        // are applied to the "Undefined Msg" text.
        if (outMsg == null)
          outMsg = "Undefined Msg: " + MsgNumber.ToString();
        else if (!System.Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-")  && _cMELRADEX!=null && cMELRADEX.cMELRADEXLog.LogIsActive)
        {
          //Debug assist:  In logging, echo english translation
          //  However, don't save so if Debug/Logging is turned on, it will have
          //  Both English and UI language
           outMsgEnglish = RsrcMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
        }
        // Text containing "{" is formatted positionally. Otherwise the inserts are appended,
        // separated by spaces, e.g. "Copied" with ["a","b"] gives "Copied a b".
        if (Inserts.Length != 0)
        {
          if (outMsg.IndexOf('{') >= 0)
          {
            outMsg = string.Format(outMsg, Inserts);
            //Debug assist:  In logging, echo english translation
            //  However, don't save so if Debug/Logging is turned on, it will have
            //  Both English and UI language
            if (!string.IsNullOrWhiteSpace(outMsgEnglish))
              outMsgEnglish = string.Format(outMsgEnglish, Inserts);
          }
          else
          {
            outMsg = outMsg + " " + string.Join(" ", Inserts);
            //Debug assist:  In logging, echo english translation
            //  However, don't save so if Debug/Logging is turned on, it will have
            //  Both English and UI language
            if (!string.IsNullOrWhiteSpace(outMsgEnglish))
              outMsgEnglish = outMsgEnglish + " " + string.Join(" ", Inserts);
          }
        }
      }
      catch (FormatException)
      {
        //Messages may contain embedded '{' and '}' which confuse string.Format.
        //  Handle the conversion by brute force.  
        //   For each string in Inserts, look for embedded "{0}", replace with the insert,.
        //   If the replacemnt fails, add the unreplaced Insert at the end of msg.

        int cntr = 0;
        string addstr = "";
        string tmpMsg;
        // Fallback for text whose braces break string.Format. Insert n replaces each literal
        // "{n}", and an insert that matches no placeholder is appended at the end instead.
        foreach (string s in Inserts)
        {
          tmpMsg = outMsg.Replace("{" + cntr.ToString() + "}", s);
          if (tmpMsg == outMsg)
            addstr = addstr + " " + s;
          else
            outMsg = tmpMsg;
          //Debug assist:  In logging, echo english translation
          //  However, don't save so if Debug/Logging is turned on, it will have
          //  Both English and UI language
          if (!string.IsNullOrWhiteSpace(outMsgEnglish))
          {
            tmpMsg = outMsgEnglish.Replace("{" + cntr.ToString() + "}", s);
            if (tmpMsg == outMsgEnglish)
              addstr = addstr + " " + s;
            else
              outMsgEnglish = tmpMsg;
          }
          cntr+=1;
        }

        outMsg += addstr;
        //Debug assist:  In logging, echo english translation
        //  However, don't save so if Debug/Logging is turned on, it will have
        //  Both English and UI language
        if (!string.IsNullOrWhiteSpace(outMsgEnglish))
          outMsgEnglish += addstr;
      }
      catch (MissingManifestResourceException eManifest)
      {
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eManifest);
        MELRADEX_MsgEnabled = false;
        outMsg = "Undefined Msg: " + MsgNumber.ToString();
      }
      catch (Exception eOther)
      {
        if (IsMELRADEXCommonInitialized)
          MELRADEX_AssertErrAttach(eOther);
        outMsg = "Undefined Msg: " + MsgNumber.ToString();
      }
      finally
      {
        //Debug assist:  In logging, echo english translation
        //  However, don't save so if Debug/Logging is turned on, it will have
        //  Both English and UI language
        if (!string.IsNullOrWhiteSpace(outMsgEnglish) && _cMELRADEX!= null && cMELRADEX.cMELRADEXLog.LogIsActive)
           _cMELRADEX.cMELRADEXLog.InsertMsg(outMsgEnglish, true);

      }
      return outMsg;
    }   // MELRADEX_Msg ( MsgNumber )


    internal static bool MELRADEX_MsgToken(ulong Token, bool RaiseError = true)
    {

      // Expects an eight-byte public key token. The token is compared as one big-endian number,
      // e.g. bytes 01 02 03 04 05 06 07 08 give 0x0102030405060708.
      byte[] Expected = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
      ulong Got = 0;
      for (int i = 0; i <= 7; i++)
        Got = (Got << 8) | Expected[i];
      if ((Got != Token))
      {
        // With RaiseError false, a mismatch returns false instead of throwing.
        if (RaiseError)
          throw new ApplicationException("Assembly has invalid signature. ");
        else
          return false;
      }
      return true;
    }

    internal static string MELRADEX_ProductVersion()
    {
      try
      {
        // Reads the calling assembly's product version. The file version below reads this assembly
        // instead.
        string result = FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location).ProductVersion;
        // Drops build metadata after the last "+", e.g. "9.1.0+abc123" becomes "9.1.0". Because
        // the test is i > 0, a leading "+" is left as it is.
        int i = result.LastIndexOf("+");
        if (i > 0)
          result = result.Substring(0, i);

        return result;
      }
      catch (Exception eOther)
      {
        // Uses the field rather than cMELRADEX because this runs while cMELRADEX is being built,
        // and the property getter would start a second construction.
        if (_cMELRADEX != null)
          _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), eOther, "");
        return "(Unknown)";
      }
    }

    internal static string MELRADEX_AssemblyFileVersion()
    {
      try
      {
        string result = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        return result;
      }
      catch (Exception eOther)
      {
        // Same as above: the field is used so a failure during construction does not re-enter the
        // getter.
        if (_cMELRADEX != null)
          _cMELRADEX.MELRADEX_ErrAttach(0, "", false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), eOther, "");
        return "";
      }
    }
	internal static MELRADEXException MELRADEX_AssertErrAttach(Exception Exception, string Desc = "", string Suffix = "")
    {
		cMELRADEX.MELRADEX_ErrAttach(0, Desc, false, -1, false, default(MELRADEXBase.EventSeverity), default(MELRADEXBase.EventCategory), Exception, Suffix);
		MELRADEXException s = cMELRADEX.MELRADEX_ThreadException;
		// For fatal severity, buffered log lines from all threads are flushed before the caller
		// continues, so they are written out first.
		if (s.EventSeverity >= MELRADEXBase.EventSeverity.esFatal)
			cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads();
        return s;
    }
  
    public static string AppPath
    {
      get
      {
        // Resolved once and cached. An empty or whitespace result is resolved again on the next
        // read.
        if (string.IsNullOrWhiteSpace(_AppPath))
        {
          _AppPath = cMELRADEX.MELRADEX_GetAppPath();

          // In debug mode, the listed product ids get a fixed install folder in place of the
          // resolved path. Any other product keeps the resolved path.
          if (cMELRADEX.DebugMode)
          {
            switch (cMELRADEX.MELRADEX_ProductId)
            {
              case MELRADEXBase.ProductIds.esfMELRADEXNotify:
              case MELRADEXBase.ProductIds.esfMELRADEXCluster:
              case MELRADEXBase.ProductIds.esfSPIEPlatform:
                _AppPath = @"C:\Program Files (x86)\Example Vendor\SureSync MFT\";
                break;
              case MELRADEXBase.ProductIds.esfMELRADEXSureSyncEnterprise:
              case MELRADEXBase.ProductIds.esfSPIEPlatformMigAdmin:
              case MELRADEXBase.ProductIds.esfMELRADEXSureSyncLivex64:
              case MELRADEXBase.ProductIds.esfSPISSWorkbench:
              case MELRADEXBase.ProductIds.esfSPIRMTService:
                _AppPath = @"C:\Program Files (x86)\Example Vendor\SureSync 9\";
                break;
            }
          }
        }

        return _AppPath;
      }
    }
    private static string _AppPath;
  }   // MELRADEXBaseSource
}   // MELRADEXBaseSource
