Imports System.Collections.ObjectModel
Imports LandaRia
Imports GalbeTec


Namespace SyncPreview

Module SPICommonSource
   'Variables and helpers shared by applications that include SPICommonSource code.

   Private _cSPI As MELRADEXBase = Nothing


   ''' <summary>
   ''' Class instance always available. Initialized on first use if not yet initialized.
   ''' </summary>
   Friend Property cSPI() As MELRADEXBase
      Get
         'Instance always available.
         If _cSPI Is Nothing Then
            ' The constructor arguments call SPI_ProductVersion and SPI_AssemblyFileVersion. Their
            ' error paths read _cSPI rather than cSPI, so building the instance cannot re-enter
            ' this getter.
            _cSPI = New MELRADEXBase("SPI", MELRADEXBase.ProductIds.Undefined, SPI_ProductVersion, SPI_AssemblyFileVersion, False, MELRADEXBase.MELRADEXProgramIds.Undefined)
         End If
         Return _cSPI
      End Get
      Set(Value As MELRADEXBase)
         ' Nothing is always accepted and clears the instance, and the first assignment is always
         ' accepted. Replacing a live instance with a different one is refused and logged, and
         ' assigning the same instance does nothing.
         If Value Is Nothing OrElse _cSPI Is Nothing Then
            _cSPI = Value
         Else
            If Value IsNot _cSPI Then
               _cSPI.cMELRADEXLog.InsertMsg(String.Format("Attempt to change instance of SPIBase from Instance={0} to {1} ignored. ", _cSPI.InstanceId.ToString, Value.InstanceId.ToString) + Environment.NewLine + MELRADEXBase.StackTrace(True, 1), True, True)
            End If
         End If
      End Set
   End Property


   Friend ReadOnly Property IsSPICommonInitialized() As Boolean
      Get
         ' Reads the field so that checking does not create an instance.
         Return _cSPI IsNot Nothing
      End Get
   End Property

#Region "Initialize SPI_Msg(n) language cross-reference"


   Private m_TextResourceMgr As System.Resources.ResourceManager
   ''' <summary>
   ''' Thread safe instance to application defined default resource manager. 
   ''' </summary>
   Friend ReadOnly Property TextResourceMgr(Optional ByVal ForceInit As Boolean = False) As System.Resources.ResourceManager
      Get
         SyncLock m_LockTextResourceMgr
            ' IsInitialized is set even when no resource is found, so later calls return Nothing
            ' without scanning again unless ForceInit is passed.
            Static IsInitialized As Boolean
            If IsInitialized Then
               If ForceInit Then
                  m_TextResourceMgr = Nothing
               Else
                  Return m_TextResourceMgr
               End If
            End If
            IsInitialized = True

            'DEFAULT ResourceManager CODE. No calls to SPI_Msg permitted prior to end of this code block.

            If m_TextResourceMgr Is Nothing Then
               Dim ResourceNames() As String = System.Reflection.Assembly.GetCallingAssembly().GetManifestResourceNames
               For Each ResourceName As String In ResourceNames
                  If ResourceName.ToLowerInvariant.EndsWith(".spitext.resources") Then
                     ' Cuts the 10-character ".resources" suffix because ResourceManager takes the
                     ' base name, e.g. "App.SPIText.resources" becomes "App.SPIText". Resources
                     ' are searched in the calling assembly, not in this one.
                     m_TextResourceMgr = New System.Resources.ResourceManager(ResourceName.Substring(0, ResourceName.Length - 10), System.Reflection.Assembly.GetCallingAssembly)
                     Exit For
                  End If
               Next
               If m_TextResourceMgr Is Nothing AndAlso ResourceNames.Length > 0 Then
                  'Default Resource Manager not found.
                  Dim ResourceName As String = ResourceNames(0)
                  ' No ".spitext.resources" entry, so the first manifest resource is used instead.
                  ' Its name is cut the same way, so it must also end in ".resources".
                  m_TextResourceMgr = New System.Resources.ResourceManager(ResourceName.Substring(0, ResourceName.Length - 10), System.Reflection.Assembly.GetCallingAssembly)
               End If
            End If
         End SyncLock

         ' Runs outside the lock. The nested TextResourceMgr read inside SPI_Msg returns early
         ' because IsInitialized is already set, so this does not recurse.
         SPI_Msg("xlxll")
         Return m_TextResourceMgr
      End Get
   End Property


   'No need for ReSetTextResourceMgr. m_TextResourceMgr is always instantiated on first need via Property TextResourceMgr()


   Private m_LockTextResourceMgr As New Object
   Private m_SPI_MsgEnabled As Boolean = True

   Friend Property SPI_MsgEnabled() As Boolean
      Get
         ' Reading this forces the resource manager to load. With no manager it stays False even
         ' after being set to True.
         If TextResourceMgr Is Nothing Then
            m_SPI_MsgEnabled = False
         End If
         Return m_SPI_MsgEnabled
      End Get
      Set(ByVal Value As Boolean)
         m_SPI_MsgEnabled = Value
      End Set
   End Property

   Private m_EnglishCultureInfo As New System.Globalization.CultureInfo("en-US")

   ''' <summary>
   ''' Returns string resource for SPI_Msg(Key)
   ''' </summary>
   Friend Function SPI_Msg(ByVal Key As String) As String
      Try
         SPI_Msg = TextResourceMgr.GetString(Key)
         If SPI_Msg Is Nothing Then
            SPI_Msg = "Undefined Msg: " & Key
         Else
            ' Only names with a hyphen count, so the neutral culture "en" is compared and logged
            ' like any other.
            If Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") Then
               'English is the base language: nothing to compare.
            Else
               'Use the field so that no SPIBase instance is created while looking up messages.
               If _cSPI IsNot Nothing AndAlso _cSPI.cMELRADEXLog.LogIsActive Then
                  Dim EnglishMsg As String = TextResourceMgr.GetString(Key, m_EnglishCultureInfo)
                  If EnglishMsg <> SPI_Msg Then
                     'Log the English text of a translated message.
                     _cSPI.cMELRADEXLog.InsertMsg("SPI_Msg " & Key & "=" & EnglishMsg, True, True)
                  End If
               End If
            End If
         End If
      Catch ex As System.Resources.MissingManifestResourceException
         ' SPI_AssertErrAttach goes through cSPI, which would create an instance. So errors are
         ' only reported once one exists.
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         'No point in repeated failure if resources aren't loaded.
         SPI_MsgEnabled = False
         SPI_Msg = "Undefined Msg: " & Key
      Catch ex As Exception
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         SPI_Msg = "Undefined Msg: " & Key
      End Try
   End Function


   ''' <summary>
   ''' Returns string resource for SPI_Msg(Key) in the given culture
   ''' </summary>
   Friend Function SPI_Msg(ByVal Key As String, ByVal CultureInfo As System.Globalization.CultureInfo) As String
      Try
         SPI_Msg = TextResourceMgr.GetString(Key, CultureInfo)
         If SPI_Msg Is Nothing Then
            SPI_Msg = "Undefined Msg: " & Key
         Else
            If Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") Then
               'English is the base language: nothing to compare.
            Else
               'Use the field so that no SPIBase instance is created while looking up messages.
               If _cSPI IsNot Nothing AndAlso _cSPI.cMELRADEXLog.LogIsActive Then
                  Dim EnglishMsg As String = TextResourceMgr.GetString(Key, m_EnglishCultureInfo)
                  If EnglishMsg <> SPI_Msg Then
                     'Log the English text of a translated message.
                     _cSPI.cMELRADEXLog.InsertMsg("SPI_Msg " & Key & "=" & EnglishMsg, True, True)
                  End If
               End If
            End If
         End If
      Catch ex As System.Resources.MissingManifestResourceException
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         'No point in repeated failure if resources aren't loaded.
         SPI_MsgEnabled = False
         SPI_Msg = "Undefined Msg: " & Key
      Catch ex As Exception
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         SPI_Msg = "Undefined Msg: " & Key
      End Try
   End Function

   ''' <summary>
   ''' Returns the message resource for MsgNumber, with any sequentially numbered {N} filled from the Inserts() array. Inserts are appended when the message has no {N}.
   ''' </summary>
   Friend Function SPI_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String

      Dim English As String = ""
      SPI_Msg = ""

      Try
         SPI_Msg = TextResourceMgr.GetString(MsgNumber.ToString)
         If SPI_Msg Is Nothing Then
            SPI_Msg = "Undefined Msg: " & MsgNumber.ToString
         Else
            If Globalization.CultureInfo.CurrentUICulture.Name.StartsWith("en-") Then
               'English is the base language: nothing to compare.
            Else
               'Use the field so that no SPIBase instance is created while looking up messages.
               If _cSPI IsNot Nothing AndAlso _cSPI.cMELRADEXLog.LogIsActive Then
                  English = TextResourceMgr.GetString(MsgNumber.ToString, m_EnglishCultureInfo)
                  If English <> SPI_Msg Then
                     'Log the English text of a translated message.
                     _cSPI.cMELRADEXLog.InsertMsg("SPI_Msg " & MsgNumber.ToString & "=" & English, True, True)
                  End If
               End If
            End If
         End If

         ' Without inserts the text is returned as stored, braces included. "Copied {0} of {1}"
         ' with ("3","5") gives "Copied 3 of 5". "Done" with ("a") gives "Done a".
         If Inserts.Length > 0 Then
            If SPI_Msg.IndexOf("{"c) >= 0 Then
               SPI_Msg = String.Format(SPI_Msg, Inserts)
               If Len(English) > 0 Then English = String.Format(English, Inserts)
            Else
               SPI_Msg &= " " & Join(Inserts, " ")
               If Len(English) > 0 Then English &= " " & Join(Inserts, " ")
            End If
         End If

      Catch ex As System.FormatException
         'Message text may not match the inserts: replace each {N} that is found.
         Dim i As Integer = 0
         Dim Pending As String = ""
         Dim PendingEnglish As String = ""
         Dim [Single] As String
         For Each Insert As String In Inserts
            [Single] = Replace(SPI_Msg, "{" & i & "}", Insert)
            If [Single] = SPI_Msg Then
               Pending &= " " & Insert
            Else
               SPI_Msg = [Single]
            End If
            If Len(English) > 0 Then
               [Single] = Replace(English, "{" & i & "}", Insert)
               If [Single] = English Then
                  PendingEnglish &= " " & Insert
               Else
                  English = [Single]
               End If
            End If
            i += 1
         Next
         SPI_Msg &= Pending
         If Len(English) > 0 Then
            English &= PendingEnglish
         End If

      Catch ex As System.Resources.MissingManifestResourceException
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         'No point in repeated failure if resources aren't loaded.
         SPI_MsgEnabled = False
         SPI_Msg = "Undefined Msg: " & MsgNumber.ToString
      Catch ex As Exception
         If IsSPICommonInitialized Then SPI_AssertErrAttach(ex)
         SPI_Msg = "Undefined Msg: " & MsgNumber.ToString
      Finally
         ' English is only filled for a non-English UI with an active log. In that case the
         ' formatted English text is logged after the raw one, even when a catch block ran.
         If Len(English) > 0 AndAlso _cSPI IsNot Nothing AndAlso _cSPI.cMELRADEXLog.LogIsActive Then
            _cSPI.cMELRADEXLog.InsertMsg(English, True, True)
         End If
      End Try

   End Function

#End Region

   ''' <summary>
   ''' Checks that the public key token of this assembly matches Token.
   ''' </summary>
   Friend Function SPI_MsgToken(ByVal Token As ULong, Optional ByVal RaiseError As Boolean = True) As Boolean
      ' A public key token is 8 bytes, folded with the first byte most significant: 01 02 03 04 05
      ' 06 07 08 becomes &H0102030405060708. An unsigned assembly has an empty token, so
      ' KeyToken(0) throws IndexOutOfRangeException before any comparison.
      Dim KeyToken() As Byte = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken()
      Dim Value As ULong
      For i As Integer = 0 To 7
         Value = (Value << 8) Or KeyToken(i)
      Next
      If Value <> Token Then
         ' With RaiseError False a mismatch returns False instead of throwing.
         If RaiseError Then
            Throw New ApplicationException("Assembly has invalid signature. ")
         End If
         SPI_MsgToken = False
      Else
         ' The skip-verification check only runs after the token matches, and it can still throw.
         TrapSkipVerifications()
         SPI_MsgToken = True
      End If
   End Function

   ''' <summary>
   ''' Refuses to run when strong name verification is skipped for any referenced assembly.
   ''' </summary>
   Private Sub TrapSkipVerifications()
      ' Opened read-only. A missing key or one with no subkeys means no entries are listed, and
      ' nothing is checked.
      Dim VerificationKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
      If VerificationKey Is Nothing OrElse VerificationKey.SubKeyCount = 0 Then
         If VerificationKey IsNot Nothing Then
            VerificationKey.Close()
         End If
      Else
         Dim SkippedNames As New ArrayList
         Dim SubKeyName As String
         For Each SubKeyName In VerificationKey.GetSubKeyNames
            ' Each subkey name is split at the first comma and only the assembly name before it is
            ' kept.
            SkippedNames.Add(SubKeyName.Split(","c)(0))
         Next
         VerificationKey.Close()
         For Each Referenced As System.Reflection.AssemblyName In System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()
            ' ArrayList.Contains uses String.Equals, so the match is case-sensitive.
            If SkippedNames.Contains(Referenced.Name) Then
               Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Returns the ProductVersion of the calling assembly's file.
   ''' </summary>
   Friend Function SPI_ProductVersion() As String
      Try
         ' Reads the file of the calling assembly. On failure the localized text of message 112 is
         ' returned, not an empty string.
         SPI_ProductVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetCallingAssembly.Location).ProductVersion

      Catch ex As Exception
         ' Uses the field because this runs while cSPI is being constructed.
         If _cSPI IsNot Nothing Then _cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, ex, "")
         Return SPI_Msg(112)
      End Try
   End Function

   ''' <summary>
   ''' Returns the FileVersion of the executing assembly's file.
   ''' </summary>
   Friend Function SPI_AssemblyFileVersion() As String
      Try
         SPI_AssemblyFileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
      Catch ex As Exception
         If _cSPI IsNot Nothing Then _cSPI.MELRADEX_ErrAttach(0, "", False, -1, False, MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, ex, "")
         Return ""
      End Try
   End Function

   ''' <summary>
   ''' SPI_AssertErrAttach At the point of assignment to SPIException
   ''' </summary>
   ''' <remarks>Allows a central location to solve exceptions.</remarks>
   Friend Function SPI_AssertErrAttach(ByVal Exception As Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "") As MELRADEXException
      cSPI.MELRADEX_ErrAttach(0, Desc, False, -1, False, MELRADEXBase.EventSeverity.Undefined, MELRADEXBase.EventCategory.Undefined, Exception, Suffix)
      SPI_AssertErrAttach = cSPI.MELRADEX_ThreadException
      ' Buffered lines are flushed only at Error_Severity or above.
      If SPI_AssertErrAttach.EventSeverity >= MELRADEXBase.EventSeverity.Error_Severity Then
         'Write last events to log when thrown for diagnostics
         cSPI.cMELRADEXLog.FlushBufferedLinesAllThreads()
      End If
   End Function


   ''' <summary>
   ''' SPI_AssertNotify At the point of catching exception
   ''' </summary>
   ''' <remarks>Allows a central location to solve exceptions.</remarks>
   Friend Function SPI_AssertNotify(ByVal Exception As Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "") As MELRADEXException
      Return SPI_AssertErrAttach(Exception, Desc, Suffix)
   End Function

   Private m_DefaultTransactionTimeout As TimeSpan = New TimeSpan(0)
   Friend Property DefaultTransactionTimeout() As TimeSpan
      Set(ByVal value As TimeSpan)
         m_DefaultTransactionTimeout = value
      End Set
      Get
         ' Zero ticks means unset, so assigning TimeSpan.Zero restores the default of 120 seconds,
         ' or 30 minutes in debug mode. This reads _cSPI directly, so an instance must already
         ' exist.
         If m_DefaultTransactionTimeout.Ticks = 0 Then
            m_DefaultTransactionTimeout = New TimeSpan(0, 0, 120)
            If _cSPI.DebugMode Then
               m_DefaultTransactionTimeout = New TimeSpan(0, 30, 0)
            End If
         End If
         Return m_DefaultTransactionTimeout
      End Get
   End Property


   Public ReadOnly Property AppPath() As String
      Get
         Return AppPath(cSPI)
      End Get
   End Property
   Public ReadOnly Property AppPath(clsSPI As MELRADEXBase) As String
      Get
         'One instance for entire program. Reset only by restarting program.
         Static SPI_PathApp As String
         ' The path is taken from the first SPIBase passed. Later calls return the cached value
         ' whatever instance they pass.
         If Len(SPI_PathApp) = 0 Then
            SPI_PathApp = clsSPI.MELRADEX_GetAppPath
            If clsSPI.DebugMode Then
               ' In debug mode SPIServerManager and SPIReports keep the real path. Unrecognised
               ' products keep it too and are logged.
               Select Case clsSPI.MELRADEX_ProductId
                  Case MELRADEXBase.ProductIds.SPIServerManager
                     Exit Select
                  Case MELRADEXBase.ProductIds.MELRADEXReports
                     Exit Select
                  Case MELRADEXBase.ProductIds.SPIMFT
                     SPI_PathApp = "c:\Vault2\MFT\Release\"
                  Case MELRADEXBase.ProductIds.SPIBOT, MELRADEXBase.ProductIds.SPIComSvcSet, MELRADEXBase.ProductIds.SPIComSvc, MELRADEXBase.ProductIds.SPIComSvcMon, MELRADEXBase.ProductIds.MELRADEXService
                     SPI_PathApp = "c:\Vault2\SureSync 9\Release\"
                  Case MELRADEXBase.ProductIds.SPISvcCEmbed
                     SPI_PathApp = "c:\Vault2\SureSync 9\Release\"
                  Case MELRADEXBase.ProductIds.SPIWeb
                     SPI_PathApp = "c:\Vault2\Web\Release\"
                  Case Else
                     clsSPI.cMELRADEXLog.InsertMsg(String.Format("AppPath for Debug SPI_ProductId={0} was not recognized. ", clsSPI.MELRADEX_ProductId), True, True)
               End Select
            End If
         End If
         Return SPI_PathApp
      End Get
   End Property

End Module 'SPICommonSource


End Namespace
