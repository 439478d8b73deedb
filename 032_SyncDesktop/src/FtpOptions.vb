' Edits FTP and SFTP connection profiles stored in the database's FtpProfiles table and exposes
' them to a WPF form through change-notifying properties. Editing works on private m_ fields:
' SetOriginalValues copies an FtpProfile entity into them, the property setters change them and
' raise notifications, and ApplyUpdates copies back onto the entity only the names listed in
' m_ChangedHash before saving. Several form choices are packed into shared columns, such as the
' TLS checkboxes into TlsProtocols and the cipher, certificate and transfer options into bits of
' Flags. A new profile is made by calling CreateWithWizard, then ApplyUpdates to insert it or
' CancelUpdates to discard it and restore the previous selection.
Imports System.Collections.ObjectModel
Imports System.Data.Entity
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports WelreRix
Imports ZendaTec
Imports LandaRia
Imports SPIStdBaseWLib
Imports SyncCommonLib
Imports SyncSQLDBLib

Namespace SyncDesktop
    ''' <summary>
    ''' Relies on TreeObjectItem for m_OriginalHash, m_ChangedHash, m_AsWizard, IsDeleted,
    ''' HasChanges and the property error helpers used below.
    ''' </summary>
    Public Class FtpOptions
        Inherits TreeObjectItem

        ''' <summary>
        ''' Prefix for trace entry names, giving names such as "FtpOptions.ApplyUpdates" in
        ''' MELRADEXEnter calls.
        ''' </summary>
        Const ModuleName = "FtpOptions"

        ''' <summary>
        ''' Combo box item that pairs a stored connection type with the text shown for it;
        ''' ConnectionTypes fills a list of these.
        ''' </summary>
        Public Class FtpConnectionType
            Public Property Type As MELRADEXFtpProperties.ConnectionType
            Public Property DisplayName As String
        End Class

        ''' <summary>
        ''' Combo box item for the security list; Type holds a DataSecurity value and is bound
        ''' against FtpSecurity, which SecureControlsVisibility compares with 0.
        ''' </summary>
        Public Class FtpSecurityType
            Public Property Type As Integer
            Public Property TypeName As String
        End Class
        ''' <summary>
        ''' Type is Int64 so it can be bound directly against the Int64 TlsCipherSuites property; it
        ''' holds a TlsCipherSuite choice, not a suite mask.
        ''' </summary>
        Public Class CipherSuiteItem
            Public Property Type As Int64
            Public Property TypeName As String
        End Class
        ''' <summary>
        ''' Combo box item whose Type holds an FtpProxyType value bound against ProxyType.
        ''' </summary>
        Public Class ProxyTypeItem
            Public Property Type As Integer
            Public Property TypeName As String
        End Class

        ''' <summary>
        ''' Proxy kinds stored in FtpProfile.ProxyType (the values the agent's FTP client reads).
        ''' </summary>
        Public Enum FtpProxyType
            pxNone = 0
            pxSocks4 = 1
            pxSocks4a = 2
            pxSocks5 = 3
            pxHttpCon = 4
        End Enum

        ''' <summary>
        ''' TLS versions stored in FtpProfile.TlsProtocols, as MELRADEXFtpProperties.AllowedTlsProtocols
        ''' reads them (MELRADEXEnums.TlsVersion bits). spAllowDefault is the set those properties
        ''' start with (TLS 1.0, 1.1 and 1.2).
        ''' </summary>
        <Flags>
        Public Enum ProtocolFlags
            spNone = TlsVersion.None
            spSSL3 = TlsVersion.SSL30
            spTLS10 = TlsVersion.TLS10
            spTLS11 = TlsVersion.TLS11
            spTLS12 = TlsVersion.TLS12
            ''' <summary>
            ''' SetOriginalValues sets UseAny only when a stored TlsProtocols equals this set
            ''' exactly, so a profile saved with TLS 1.2 alone loads with UseAny off and only
            ''' UseTLS12 checked.
            ''' </summary>
            spAllowDefault = TlsVersion.TLS10 Or TlsVersion.TLS11 Or TlsVersion.TLS12
        End Enum

        ''' <summary>
        ''' Lookup lists for the combo boxes; each is filled on its first read and then reused
        ''' unchanged.
        ''' </summary>
        Private m_ConnectionTypes As New ObservableCollection(Of FtpConnectionType)
        Private m_SecurityTypesCollection As New ObservableCollection(Of FtpSecurityType)
        Private m_CipherSuitesCollection As New ObservableCollection(Of CipherSuiteItem)
        Private m_FtpProxyTypeCollection As New ObservableCollection(Of ProxyTypeItem)

        ''' <summary>
        ''' Entity being edited. It is read with AsNoTracking and belongs to no context between
        ''' edits, which is why ApplyUpdates attaches it. Nothing means no selection, and
        ''' SetOriginalValues then loads blank defaults.
        ''' </summary>
        Private m_FtpProfile As FtpProfile = Nothing
        Private m_ProfileName As String = ""
        ''' <summary>
        ''' Selected id kept apart from m_FtpProfile: setting it raises notifications but loads
        ''' nothing, while SelectedFtpProfile does the loading.
        ''' </summary>
        Private m_SelectedFtpProfileId As Integer = 0
        ''' <summary>
        ''' Holds the selection while a wizard-created profile is open, so CancelUpdates can put it
        ''' back.
        ''' </summary>
        Private m_SavedFtpProfileId As Integer = 0
        ''' <summary>
        ''' One instance that the FtpProfiles getter clears and refills, so bindings keep the same
        ''' collection object.
        ''' </summary>
        Private m_FtpProfiles As New ObservableCollection(Of FtpProfile)

        Public ReadOnly Property EnableDetailGrid() As Boolean
            Get
                ' The detail fields are editable while creating a new profile, even before one
                ' exists, or whenever a profile is loaded.
                Return (AsWizard OrElse m_FtpProfile IsNot Nothing)
            End Get
        End Property
        Public Property ProfileName As String
            Get
                Return m_ProfileName
            End Get
            Set(value As String)
                ' The trimmed text is what gets compared, so adding only leading or trailing
                ' spaces is not a change and raises nothing.
                Dim strVal As String = Trim(value)
                If strVal <> ProfileName Then
                    m_ProfileName = strVal
                    OnPropertyChanged("ProfileName", False, False)
                End If
            End Set
        End Property
        Public Property ConnectionType() As MELRADEXFtpProperties.ConnectionType
            Get
                Return m_ConnectionType
            End Get
            Set(ByVal value As MELRADEXFtpProperties.ConnectionType)
                ' A new connection type resets the port to its default, 22 for SFTP and 21 for
                ' anything else, overwriting a custom port. For example, switching FTP on 2121 to
                ' SFTP gives 22, and switching back gives 21.
                If value = m_ConnectionType Then Exit Property
                m_ConnectionType = value
                If value = MELRADEXFtpProperties.ConnectionType.ctSFTP Then
                    PortNumber = 22
                Else
                    PortNumber = 21
                End If
                OnPropertyChanged("ConnectionType", False, False)
            End Set
        End Property
        Public Property PortNumber As Integer
            Get
                Return m_PortNumber
            End Get
            Set(ByVal value As Integer)
                If value = m_PortNumber Then Exit Property
                m_PortNumber = value
                OnPropertyChanged("PortNumber", False, False)
            End Set
        End Property
        Public Property FtpSecurity As Integer
            Get
                Return m_FtpSecurity
            End Get
            Set(ByVal value As Integer)
                If value = m_FtpSecurity Then Exit Property
                m_FtpSecurity = value
                OnPropertyChanged("FtpSecurity", False, False)
                ' SecureControlsVisibility is derived from m_FtpSecurity, so it must be
                ' re-notified whenever the security mode changes.
                OnPropertyChanged("SecureControlsVisibility", True, False)
            End Set
        End Property

        Public Property UseTLS10() As Boolean
            Get
                Return m_UseTLS10
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseTLS10 Then Exit Property
                m_UseTLS10 = value
                ' Unchecking any single version also clears UseAny. Checking one never sets
                ' UseAny, so checking all four by hand still leaves UseAny False.
                If Not m_UseTLS10 Then UseAny = False
                OnPropertyChanged("UseTLS10", False, False)
            End Set
        End Property
        Public Property UseTLS11() As Boolean
            Get
                Return m_UseTLS11
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseTLS11 Then Exit Property
                m_UseTLS11 = value
                If Not m_UseTLS11 Then UseAny = False
                OnPropertyChanged("UseTLS11", False, False)
            End Set
        End Property
        Public Property UseTLS12() As Boolean
            Get
                Return m_UseTLS12
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseTLS12 Then Exit Property
                m_UseTLS12 = value
                If Not m_UseTLS12 Then UseAny = False
                OnPropertyChanged("UseTLS12", False, False)
            End Set
        End Property
        Public Property UseSSL30() As Boolean
            Get
                Return m_UseSSL30
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseSSL30 Then Exit Property
                m_UseSSL30 = value
                If Not m_UseSSL30 Then UseAny = False
                OnPropertyChanged("UseSSL30", False, False)
            End Set
        End Property
        Public Property UseAny() As Boolean
            Get
                Return m_UseAny
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseAny Then Exit Property
                m_UseAny = value
                ' Turning UseAny on ticks all four versions through their setters, so each raises
                ' its own notification. Turning it off leaves the individual checkboxes as they
                ' were.
                If m_UseAny Then
                    UseTLS10 = True
                    UseTLS11 = True
                    UseTLS12 = True
                    UseSSL30 = True
                End If

                OnPropertyChanged("UseAny", False, False)
            End Set
        End Property
        Public Property TlsCipherSuites() As Int64
            Get
                Return m_TlsCipherSuites
            End Get
            Set(ByVal value As Int64)
                If value = m_TlsCipherSuites Then Exit Property
                m_TlsCipherSuites = value
                OnPropertyChanged("TlsCipherSuites", False, False)
            End Set
        End Property

        Public Property UsePassive() As Boolean
            Get
                Return m_UsePassive
            End Get
            Set(ByVal value As Boolean)
                If value = m_UsePassive Then Exit Property
                m_UsePassive = value
                OnPropertyChanged("UsePassive", False, False)
            End Set
        End Property
        Public Property UseClearCommandChannel() As Boolean
            Get
                Return m_UseClearCommandChannel
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseClearCommandChannel Then Exit Property
                m_UseClearCommandChannel = value
                OnPropertyChanged("UseClearCommandChannel", False, False)
            End Set
        End Property
        Public Property ProxyName() As String
            Get
                Return m_ProxyName
            End Get
            Set(ByVal value As String)
                Dim strVal As String = Trim(value)
                If strVal <> m_ProxyName Then
                    m_ProxyName = strVal
                    OnPropertyChanged("ProxyName", False, False)
                End If
            End Set
        End Property
        Public Property IgnoreCertErrors() As Boolean
            Get
                Return m_IgnoreCertErrors
            End Get
            Set(ByVal value As Boolean)
                If value = m_IgnoreCertErrors Then Exit Property
                m_IgnoreCertErrors = value
                OnPropertyChanged("IgnoreCertErrors", False, False)
            End Set
        End Property
        Public Property ProxyType() As Integer
            Get
                Return m_ProxyType
            End Get
            Set(ByVal value As Integer)
                If value = m_ProxyType Then Exit Property
                m_ProxyType = value
                OnPropertyChanged("ProxyType", False, False)
            End Set
        End Property
        Public Property ProxyPortNumber() As Integer
            Get
                Return m_ProxyPortNumber
            End Get
            Set(ByVal value As Integer)
                If value = m_ProxyPortNumber Then Exit Property
                m_ProxyPortNumber = value
                OnPropertyChanged("ProxyPortNumber", False, False)
            End Set
        End Property
        Public Property ProxyBypass() As String
            Get
                Return m_ProxyBypass
            End Get
            Set(ByVal value As String)
                Dim strVal As String = Trim(value)
                If strVal <> m_ProxyBypass Then
                    m_ProxyBypass = strVal
                    OnPropertyChanged("ProxyBypass", False, False)
                End If
            End Set
        End Property
        Public Property ProxyUserName() As String
            Get
                Return m_ProxyUserName
            End Get
            Set(ByVal value As String)
                Dim strVal As String = Trim(value)
                If strVal <> m_ProxyUserName Then
                    m_ProxyUserName = strVal
                    OnPropertyChanged("ProxyUserName", False, False)
                End If
            End Set
        End Property
        Public Property ProxyPassword() As String
            Get
                Return m_ProxyPassword
            End Get
            Set(ByVal value As String)
                Dim strVal As String = Trim(value)
                If strVal <> m_ProxyPassword Then
                    m_ProxyPassword = strVal
                    OnPropertyChanged("ProxyPassword", False, False)
                End If
            End Set
        End Property
        Public Property IsFileCatalystServer As Boolean
            Get
                Return m_IsFileCatalystServer
            End Get
            Set(ByVal value As Boolean)
                If value = m_IsFileCatalystServer Then Exit Property
                m_IsFileCatalystServer = value
                OnPropertyChanged("IsFileCatalystServer", False, False)
            End Set
        End Property
        Public Property ForceUDP As Boolean
            Get
                Return m_ForceUDP
            End Get
            Set(ByVal value As Boolean)
                If value = m_ForceUDP Then Exit Property
                m_ForceUDP = value
                OnPropertyChanged("ForceUDP", False, False)
            End Set
        End Property
        Public Property UseCongestionControl As Boolean
            Get
                Return m_UseCongestionControl
            End Get
            Set(ByVal value As Boolean)
                If value = m_UseCongestionControl Then Exit Property
                m_UseCongestionControl = value
                OnPropertyChanged("UseCongestionControl", False, False)
            End Set
        End Property

        ''' <summary>
        ''' ApplyUpdates stores this value in the profile's CongestionControlStrategy column, and
        ''' SetOriginalValues reads it back from there.
        ''' </summary>
        Public Property TargetTransferRate As Integer
            Get
                Return m_TargetTransferRate
            End Get
            Set(ByVal value As Integer)
                If value = m_TargetTransferRate Then Exit Property
                m_TargetTransferRate = value
                OnPropertyChanged("TargetTransferRate", False, False)
            End Set
        End Property

        Public ReadOnly Property SecureControlsVisibility As Visibility
            Get
                Dim vis As Visibility = Windows.Visibility.Collapsed
                ' Any security mode other than 0 shows the secure connection controls; mode 0
                ' hides them.
                If m_FtpSecurity <> 0 Then vis = Windows.Visibility.Visible
                Return vis
            End Get
        End Property

        ''' <summary>
        ''' SetOriginalValues and ApplyUpdates use these fields directly rather than the setters.
        ''' Loading a profile therefore skips setter side effects such as the port reset in
        ''' ConnectionType.
        ''' </summary>
        Private m_ConnectionType As MELRADEXFtpProperties.ConnectionType
        Private m_PortNumber As Integer
        Private m_FtpSecurity As Integer
        Private m_UseTLS10 As Boolean
        Private m_UseTLS11 As Boolean
        Private m_UseTLS12 As Boolean
        Private m_UseSSL30 As Boolean
        Private m_UseAny As Boolean
        Private m_TlsCipherSuites As Int64
        Private m_UsePassive As Boolean
        Private m_UseClearCommandChannel As Boolean
        Private m_IgnoreCertErrors As Boolean
        Private m_ProxyType As Integer
        Private m_ProxyName As String
        Private m_ProxyPortNumber As Integer
        Private m_ProxyBypass As String
        Private m_ProxyPassword As String
        Private m_ProxyUserName As String
        Private m_IsFileCatalystServer As Boolean
        Private m_ForceUDP As Boolean
        Private m_UseCongestionControl As Boolean
        Private m_TargetTransferRate As Integer

        Public ReadOnly Property FtpProfiles As ObservableCollection(Of FtpProfile)
            Get
                ' Each read re-queries the database and refills the same collection, so raising a
                ' change for "FtpProfiles" is how the list is refreshed after an insert or delete.
                m_FtpProfiles.Clear()
                Using ctxSureSync = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' The profiles are read untracked, sorted by name, and the context is disposed
                    ' at End Using. Entities taken from this list are therefore detached when
                    ' later passed to SelectedFtpProfile.
                    Dim sortedFtpProfiles = EntityHelper.ExecuteLinqQuery(Function() (From ProfList In ctxSureSync.FtpProfiles.AsNoTracking() Order By ProfList.ProfileName Select ProfList).ToList(), "ProfilesList")
                    For Each ftpProf As FtpProfile In sortedFtpProfiles
                        m_FtpProfiles.Add(ftpProf)
                    Next
                End Using

                Return m_FtpProfiles
            End Get
        End Property

        Public ReadOnly Property ConnectionTypes As ObservableCollection(Of FtpConnectionType)
            Get
                ' Built only once; later reads return the same two items.
                If m_ConnectionTypes.Count = 0 Then
                    Dim newConnType As New FtpConnectionType
                    newConnType.DisplayName = "FTP"
                    newConnType.Type = MELRADEXFtpProperties.ConnectionType.ctFTP
                    m_ConnectionTypes.Add(newConnType)

                    newConnType = New FtpConnectionType
                    newConnType.DisplayName = "SFTP"
                    newConnType.Type = MELRADEXFtpProperties.ConnectionType.ctSFTP
                    m_ConnectionTypes.Add(newConnType)
                End If
                Return m_ConnectionTypes
            End Get
        End Property

        Public ReadOnly Property FtpSecurityTypes As ObservableCollection(Of FtpSecurityType)
            Get
                ' Filled once with the three DataSecurity modes in the order the combo box shows
                ' them.
                If m_SecurityTypesCollection.Count = 0 Then
                    Dim newSecType As New FtpSecurityType
                    newSecType.TypeName = "Unsecure"
                    newSecType.Type = MELRADEXFtpProperties.DataSecurity.dsDataUnsecure
                    m_SecurityTypesCollection.Add(newSecType)
                    newSecType = New FtpSecurityType
                    newSecType.TypeName = "Implicit"
                    newSecType.Type = MELRADEXFtpProperties.DataSecurity.dsDataSecImplicit
                    m_SecurityTypesCollection.Add(newSecType)
                    newSecType = New FtpSecurityType
                    newSecType.TypeName = "Explicit"
                    newSecType.Type = MELRADEXFtpProperties.DataSecurity.dsDataSecExplicit
                    m_SecurityTypesCollection.Add(newSecType)
                End If
                Return m_SecurityTypesCollection
            End Get
        End Property
        Public ReadOnly Property CipherSuites As ObservableCollection(Of CipherSuiteItem)
            Get
                ' Only two cipher choices exist; ApplyUpdates turns the selected one into a Flags
                ' bit rather than a suite mask.
                If m_CipherSuitesCollection.Count = 0 Then
                    Dim newCipherSuite As New CipherSuiteItem
                    newCipherSuite.Type = MELRADEXFtpProperties.TlsCipherSuite.tcAllSuites
                    newCipherSuite.TypeName = "All suites"

                    m_CipherSuitesCollection.Add(newCipherSuite)
                    newCipherSuite = New CipherSuiteItem
                    newCipherSuite.Type = MELRADEXFtpProperties.TlsCipherSuite.tcSecureSuitesOnly
                    newCipherSuite.TypeName = "Secure suites only"
                    m_CipherSuitesCollection.Add(newCipherSuite)
                End If
                Return m_CipherSuitesCollection
            End Get
        End Property
        Public ReadOnly Property ProxyTypes As ObservableCollection(Of ProxyTypeItem)
            Get
                ' Entries follow the FtpProxyType values 0 to 4, so ProxyType binds straight to
                ' Type.
                If m_FtpProxyTypeCollection.Count = 0 Then
                    Dim newProxyType As New ProxyTypeItem
                    newProxyType.TypeName = "None"
                    newProxyType.Type = FtpProxyType.pxNone
                    m_FtpProxyTypeCollection.Add(newProxyType)

                    newProxyType = New ProxyTypeItem
                    newProxyType.TypeName = "Socks4"
                    newProxyType.Type = FtpProxyType.pxSocks4
                    m_FtpProxyTypeCollection.Add(newProxyType)

                    newProxyType = New ProxyTypeItem
                    newProxyType.TypeName = "Socks4a"
                    newProxyType.Type = FtpProxyType.pxSocks4a
                    m_FtpProxyTypeCollection.Add(newProxyType)

                    newProxyType = New ProxyTypeItem
                    newProxyType.TypeName = "Socks5"
                    newProxyType.Type = FtpProxyType.pxSocks5
                    m_FtpProxyTypeCollection.Add(newProxyType)

                    newProxyType = New ProxyTypeItem
                    newProxyType.TypeName = "Http Connect"
                    newProxyType.Type = FtpProxyType.pxHttpCon
                    m_FtpProxyTypeCollection.Add(newProxyType)

                End If
                Return m_FtpProxyTypeCollection
            End Get
        End Property

        Public Property SelectedFtpProfileId As Integer
            Get
                Return m_SelectedFtpProfileId
            End Get
            Set(ByVal value As Integer)
                If value = m_SelectedFtpProfileId Then Exit Property
                m_SelectedFtpProfileId = value
                ' Selecting or clearing an id changes whether the detail grid is enabled, so
                ' EnableDetailGrid is re-notified as well.
                OnPropertyChanged("SelectedFtpProfileId", True, False)
                OnPropertyChanged("EnableDetailGrid", True, False)
            End Set
        End Property
        Public Property SelectedFtpProfile As FtpProfile
            Get
                Return m_FtpProfile
            End Get
            Set(ByVal value As FtpProfile)
                ' The comparison is by reference: a different instance of the same row still
                ' triggers a reload of every field.
                If value Is m_FtpProfile Then Exit Property
                m_FtpProfile = value
                ' Reloads every backing field from the new entity (or defaults when Nothing) and
                ' discards pending edits, since SetOriginalValues clears m_ChangedHash.
                SetOriginalValues(False, True)

                OnPropertyChanged("SelectedFtpProfile", True, False)
            End Set
        End Property

        Public Overrides Sub CancelUpdates()
            Try
                MyBase.CancelUpdates()
                ' Pending edits are dropped before the reload below, so none survive the cancel.
                m_ChangedHash.Clear()
                ' During the wizard the unsaved new entity is thrown away and the selection saved
                ' by CreateWithWizard is restored, for example going back to profile 5 after
                ' creating a profile is cancelled.
                If Me.AsWizard Then
                    m_FtpProfile = Nothing
                    m_SelectedFtpProfileId = m_SavedFtpProfileId
                    m_SavedFtpProfileId = 0
                End If

                ' With m_FtpProfile now Nothing after a cancelled wizard, this loads blank
                ' defaults; otherwise it reverts the fields to the stored profile.
                SetOriginalValues(False, True)
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                ' Wizard mode ends here even if the steps above threw, so the form cannot stay in
                ' create mode.
                Me.m_AsWizard = False
                OnPropertyChanged("SelectedFtpProfileId", True, False)
                OnPropertyChanged("HasChanges", True, False)
            End Try

        End Sub

        Public Function CreateWithWizard(Optional IsNested As Boolean = False) As Boolean
            Dim iAL As Integer
            Dim RetVal As Boolean = False
            Try
                ' The value returned by MELRADEXEnter is handed to MELRADEXExit in Finally, so
                ' every exit path closes the trace entry.
                iAL = cSPI.MELRADEXEnter(ModuleName & ".CreateWithWizard", CType(1, MELRADEXBase.EnterExitTraceLevels))
                ' The current selection is saved before it is cleared, so CancelUpdates can
                ' restore it.
                m_SavedFtpProfileId = m_SelectedFtpProfileId
                Me.SelectedFtpProfileId = 0
                ' Wizard mode is set before the entity exists, so EnableDetailGrid is already True
                ' and ApplyUpdates will insert rather than update.
                m_AsWizard = True
                OnPropertyChanged("AsWizard", True, False)
                Me.CreateNewFtpProfile()
                Me.IsDeleted = False
                ' Loads the new entity's defaults into the fields and marks them as the unchanged
                ' originals.
                SetOriginalValues(False, True)
                ' Blanking the name after the reload goes through the setter, so the generated
                ' default name shows as a change. The user must then type a name, because
                ' ValidateProfileName rejects an empty one.
                Me.ProfileName = ""
                RetVal = True
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                ' Raised in Finally so the form refreshes its selection and grid state even if
                ' creation failed.
                OnPropertyChanged("SelectedFtpProfile", True, False)
                OnPropertyChanged("EnableDetailGrid", True, False)
                cSPI.MELRADEXExit(iAL)
            End Try

            Return RetVal
        End Function

        Public Overrides Sub ApplyUpdates(Optional PassedContext As SureSyncEntities = Nothing)
            Dim iAL As Integer
            Dim ctxSureSync As SureSyncEntities = PassedContext

            Try
                iAL = cSPI.MELRADEXEnter(ModuleName & ".ApplyUpdates", CType(1, MELRADEXBase.EnterExitTraceLevels))
                ' A profile deleted through DeleteItem is skipped without saving or reporting.
                If Me.IsDeleted Then Exit Sub
                Me.ValidateProfile()
                If Me.HasErrors Then
                    ' On a validation failure the errors are shown and nothing is written;
                    ' RaisePropChngOnChangedPropertyErrors lets the bound fields show their
                    ' errors.
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5919) & vbCrLf & "{0}", Me.Error), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    RaisePropChngOnChangedPropertyErrors()
                    Exit Sub
                End If

                ' A context passed in is only borrowed and stays open; one created here is
                ' disposed in Finally.
                If ctxSureSync Is Nothing Then ctxSureSync = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim bTLSSet As Boolean = False
                ' Only properties recorded in m_ChangedHash are copied, so unedited columns keep
                ' the values the entity already holds.
                For Each strProperty As String In m_ChangedHash.Keys.Cast(Of String)()
                    Select Case strProperty
                        Case "ProfileName"
                            m_FtpProfile.ProfileName = m_ProfileName
                        Case "ConnectionType"
                            m_FtpProfile.ConnectionType = m_ConnectionType
                        Case "PortNumber"
                            m_FtpProfile.Port = m_PortNumber
                        Case "FtpSecurity"
                            m_FtpProfile.FtpSecurity = m_FtpSecurity
                        ' All five TLS checkboxes share the one TlsProtocols column, which is
                        ' rebuilt only once per save however many of them changed. For example,
                        ' UseAny off with TLS 1.1 and 1.2 checked stores spTLS11 Or spTLS12, and
                        ' UseAny on stores spAllowDefault.
                        Case "UseAny", "UseSSL30", "UseTLS10", "UseTLS11", "UseTLS12"
                            If Not bTLSSet Then
                                m_FtpProfile.TlsProtocols = ProtocolFlags.spNone
                                If m_UseAny Then
                                    m_FtpProfile.TlsProtocols = ProtocolFlags.spAllowDefault
                                Else
                                    If m_UseTLS10 Then m_FtpProfile.TlsProtocols = m_FtpProfile.TlsProtocols Or ProtocolFlags.spTLS10
                                    If m_UseTLS11 Then m_FtpProfile.TlsProtocols = m_FtpProfile.TlsProtocols Or ProtocolFlags.spTLS11
                                    If m_UseTLS12 Then m_FtpProfile.TlsProtocols = m_FtpProfile.TlsProtocols Or ProtocolFlags.spTLS12
                                    If m_UseSSL30 Then m_FtpProfile.TlsProtocols = m_FtpProfile.TlsProtocols Or ProtocolFlags.spSSL3
                                End If
                                bTLSSet = True
                            End If

                        Case "TlsCipherSuites"
                            ' The cipher choice is kept as a Flags bit and the numeric
                            ' TlsCipherSuites column is zeroed, so SetOriginalValues reads the
                            ' choice back through its Flags branch.
                            m_FtpProfile.Flags = m_FtpProfile.Flags And Not MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowAllCipherSuites
                            If m_TlsCipherSuites = MELRADEXFtpProperties.TlsCipherSuite.tcSecureSuitesOnly Then
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowSecureCihperSuitsOnly
                            Else
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowAllCipherSuites
                            End If
                            m_FtpProfile.TlsCipherSuites = 0

                        Case "UsePassive"
                            m_FtpProfile.Passive = m_UsePassive
                        Case "UseClearCommandChannel"
                            m_FtpProfile.UseClearCommandChannel = m_UseClearCommandChannel
                        Case "IgnoreCertErrors"
                            ' Each checkbox maps to one bit of Flags. Or sets the bit and And Not
                            ' clears it, leaving the other bits untouched, so toggling certificate
                            ' errors does not alter the cipher or transfer bits.
                            If m_IgnoreCertErrors Then
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IgnoreCertificateErrors
                            Else
                                m_FtpProfile.Flags = m_FtpProfile.Flags And Not MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IgnoreCertificateErrors
                            End If
                        Case "IsFileCatalystServer"
                            If m_IsFileCatalystServer Then
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IsFileCatalystServer
                            Else
                                m_FtpProfile.Flags = m_FtpProfile.Flags And Not MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IsFileCatalystServer
                            End If
                        Case "ForceUDP"
                            If m_ForceUDP Then
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.ForceUDP
                            Else
                                m_FtpProfile.Flags = m_FtpProfile.Flags And Not MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.ForceUDP
                            End If
                        Case "UseCongestionControl"
                            If m_UseCongestionControl Then
                                m_FtpProfile.Flags = m_FtpProfile.Flags Or MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.UseCongestionControl
                            Else
                                m_FtpProfile.Flags = m_FtpProfile.Flags And Not MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.UseCongestionControl
                            End If
                        Case "TargetTransferRate"
                            m_FtpProfile.CongestionControlStrategy = m_TargetTransferRate
                        Case "ProxyType"
                            m_FtpProfile.ProxyType = m_ProxyType
                        Case "ProxyName"
                            m_FtpProfile.ProxyName = m_ProxyName
                        Case "ProxyPortNumber"
                            m_FtpProfile.ProxyPort = m_ProxyPortNumber
                        Case "ProxyBypass"
                            m_FtpProfile.ProxyBypass = m_ProxyBypass
                        Case "ProxyPassword"
                            m_FtpProfile.ProxyPassword = m_ProxyPassword
                        Case "ProxyUserName"
                            m_FtpProfile.ProxyUserName = m_ProxyUserName
                    End Select
                Next

                ' A wizard profile is added as a new row. An edited one was loaded untracked, so
                ' it is attached and marked Modified, which writes every column, not only the
                ' changed ones.
                If Me.AsWizard Then
                    ctxSureSync.FtpProfiles.Add(m_FtpProfile)
                    ' Audit columns are stamped with the UTC time and the current user and machine
                    ' on both insert and update.
                    m_FtpProfile.AlterDate = Date.UtcNow
                    m_FtpProfile.AlterUser = SPIBaseW.UserAndMachineNames
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_FtpProfile.ToString, True, True)
                ElseIf HasChanges Then
                    ctxSureSync.FtpProfiles.Attach(m_FtpProfile)
                    ctxSureSync.Entry(m_FtpProfile).State = EntityState.Modified
                    m_FtpProfile.AlterDate = Date.UtcNow
                    m_FtpProfile.AlterUser = SPIBaseW.UserAndMachineNames
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_FtpProfile.ToString, True, True)
                End If
                ' If the save throws, m_ChangedHash is left as it is, so the edits stay pending
                ' and can be saved again.
                cSyncDBAccess.SaveChanges(ctxSureSync)
                m_ChangedHash.Clear()

                ' After a successful save the saved values become the new originals, so HasChanges
                ' goes back to False.
                SetOriginalValues(False, True)
                If Me.AsWizard Then
                    OnPropertyChanged("FtpProfiles", True, False)
                    ' The new row's id is assigned directly to the field, bypassing the setter,
                    ' and then announced so the refreshed list selects the profile just created.
                    m_SelectedFtpProfileId = m_FtpProfile.FtpProfileID
                    OnPropertyChanged("SelectedFtpProfileId", True, False)
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                ' Disposes only a context created inside this method; a caller's context is left
                ' for the caller.
                If PassedContext Is Nothing AndAlso ctxSureSync IsNot Nothing Then
                    ctxSureSync.Dispose()
                End If
                OnPropertyChanged("HasChanges", True, False)
                cSPI.MELRADEXExit(iAL)
            End Try

        End Sub
        Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
        End Sub
        Public Overrides Function DeleteItem(Optional ForceDelete As Boolean = False, Optional PassedContext As SureSyncEntities = Nothing) As Boolean
            Dim RetVal As Boolean = False
            Dim iAL As Integer

            Try
                iAL = cSPI.MELRADEXEnter(ModuleName & ".DeleteItem", CType(1, MELRADEXBase.EnterExitTraceLevels))
                ' Without a loaded profile nothing is asked or deleted, but the method still
                ' returns True.
                If m_FtpProfile IsNot Nothing Then
                    'Verify the user intends to delete this profile
                    If g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6597), m_FtpProfile.ProfileName), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                        'Delete ftp profile and refresh the ftp profiles collection:
                        Using ctxSureSync As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                            ' The row is deleted by id with a parameterized SQL command rather
                            ' than through the entity, so no tracked entity is needed.
                            cSyncDBAccess.ExecuteSqlCommand(ctxSureSync, "Delete FTPProfiles Where FTPProfileId=@P0 ", m_FtpProfile.FtpProfileID)
                        End Using
                        ' Clearing the selection and refreshing the list removes the deleted
                        ' profile from the form.
                        SelectedFtpProfileId = 0
                        OnPropertyChanged("FtpProfiles", True, False)
                        ' Marks the item deleted so a later ApplyUpdates exits without writing it
                        ' back.
                        Me.IsDeleted = True
                    End If
                End If
                ' True means no exception occurred; it is also True when the user declined the
                ' confirmation.
                RetVal = True
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(iAL)
            End Try

            Return RetVal
        End Function

        Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
            Throw New NotSupportedException
        End Function

        Protected Overrides Sub SetOriginalValues(Optional IsNewItem As Boolean = False, Optional RaiseChangeEvents As Boolean = False)
            Dim iAL As Integer

            Try
                iAL = cSPI.MELRADEXEnter(ModuleName & ".SetOriginalValues", CType(1, MELRADEXBase.EnterExitTraceLevels))
                ' Both hashes are cleared first, so loading always starts with no recorded edits.
                m_OriginalHash.Clear()
                m_ChangedHash.Clear()
                ' With no profile, the fields get defaults and plain notifications but no cached
                ' originals; for example, congestion control defaults to on and the proxy type to
                ' none.
                If m_FtpProfile Is Nothing Then
                    m_ProfileName = ""
                    Me.OnPropertyChanged("ProfileName", True, False)

                    m_ConnectionType = 0
                    Me.OnPropertyChanged("ConnectionType", True, False)

                    m_PortNumber = 0
                    Me.OnPropertyChanged("PortNumber", True, False)

                    m_FtpSecurity = 0
                    Me.OnPropertyChanged("FtpSecurity", True, False)

                    m_UseTLS10 = False
                    Me.OnPropertyChanged("UseTLS10", True, False)

                    m_UseTLS11 = False
                    Me.OnPropertyChanged("UseTLS11", True, False)

                    m_UseTLS12 = False
                    Me.OnPropertyChanged("UseTLS12", True, False)

                    m_UseAny = False
                    Me.OnPropertyChanged("UseAny", True, False)

                    m_UseSSL30 = False
                    Me.OnPropertyChanged("UseSSL30", True, False)

                    m_TlsCipherSuites = 0
                    Me.OnPropertyChanged("TlsCipherSuites", True, False)

                    m_UsePassive = False
                    Me.OnPropertyChanged("UsePassive", True, False)

                    m_UseClearCommandChannel = False
                    Me.OnPropertyChanged("UseClearCommandChannel", True, False)

                    m_IgnoreCertErrors = False
                    Me.OnPropertyChanged("IgnoreCertErrors", True, False)

                    m_ProxyType = FtpProxyType.pxNone
                    Me.OnPropertyChanged("ProxyType", True, False)

                    m_ProxyName = ""
                    Me.OnPropertyChanged("ProxyName", True, False)

                    m_ProxyPortNumber = 0
                    Me.OnPropertyChanged("ProxyPortNumber", True, False)

                    m_ProxyBypass = ""
                    Me.OnPropertyChanged("ProxyBypass", True, False)

                    m_ProxyUserName = ""
                    Me.OnPropertyChanged("ProxyUserName", True, False)

                    m_ProxyPassword = ""
                    Me.OnPropertyChanged("ProxyPassword", True, False)

                    m_IsFileCatalystServer = False
                    Me.OnPropertyChanged("IsFileCatalystServer", True, False)

                    m_ForceUDP = False
                    Me.OnPropertyChanged("ForceUDP", True, False)

                    m_UseCongestionControl = True
                    Me.OnPropertyChanged("UseCongestionControl", True, False)

                    m_TargetTransferRate = 0
                    Me.OnPropertyChanged("TargetTransferRate", True, False)
                Else
                    ' Each field is copied and then cached as its original value, which the base
                    ' class uses to decide what counts as a change.
                    m_ProfileName = m_FtpProfile.ProfileName
                    Me.CacheOriginalPropertyValue("ProfileName", RaiseChangeEvents)

                    m_ConnectionType = m_FtpProfile.ConnectionType
                    Me.CacheOriginalPropertyValue("ConnectionType", RaiseChangeEvents)

                    m_PortNumber = m_FtpProfile.Port
                    Me.CacheOriginalPropertyValue("PortNumber", RaiseChangeEvents)

                    m_FtpSecurity = m_FtpProfile.FtpSecurity
                    Me.CacheOriginalPropertyValue("FtpSecurity", RaiseChangeEvents)

                    ' UseAny is set only by an exact match with spAllowDefault; the single version
                    ' bits are still decoded below, so all three TLS boxes show as checked too.
                    m_UseAny = (m_FtpProfile.TlsProtocols = ProtocolFlags.spAllowDefault)
                    Me.CacheOriginalPropertyValue("UseAny", RaiseChangeEvents)

                    ' The masked result is nonzero when the bit is set, and converts to True; for
                    ' example, TlsProtocols holding spTLS10 Or spTLS12 gives True here and False
                    ' for TLS 1.1.
                    m_UseTLS10 = (m_FtpProfile.TlsProtocols And ProtocolFlags.spTLS10)
                    Me.CacheOriginalPropertyValue("UseTLS10", RaiseChangeEvents)

                    m_UseTLS11 = (m_FtpProfile.TlsProtocols And ProtocolFlags.spTLS11)
                    Me.CacheOriginalPropertyValue("UseTLS11", RaiseChangeEvents)

                    m_UseTLS12 = (m_FtpProfile.TlsProtocols And ProtocolFlags.spTLS12)
                    Me.CacheOriginalPropertyValue("UseTLS12", RaiseChangeEvents)

                    m_UseSSL30 = (m_FtpProfile.TlsProtocols And ProtocolFlags.spSSL3)
                    Me.CacheOriginalPropertyValue("UseSSL30", RaiseChangeEvents)

                    ' Here And binds tighter than OrElse, so this tests whether either cipher bit
                    ' is present in Flags. When FtpAllowAllCipherSuites is present, the next line
                    ' overrides the secure-only default.
                    If m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowSecureCihperSuitsOnly OrElse m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowAllCipherSuites Then
                        m_TlsCipherSuites = MELRADEXFtpProperties.TlsCipherSuite.tcSecureSuitesOnly
                        If m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.FtpAllowAllCipherSuites Then m_TlsCipherSuites = MELRADEXFtpProperties.TlsCipherSuite.tcAllSuites
                    Else
                        ' Without a cipher flag, the numeric column decides: exactly
                        ' Int32.MaxValue loads as all suites, and any other number, including 0,
                        ' loads as secure suites only.
                        If m_FtpProfile.TlsCipherSuites = Int32.MaxValue Then
                            m_TlsCipherSuites = MELRADEXFtpProperties.TlsCipherSuite.tcAllSuites
                        Else
                            m_TlsCipherSuites = MELRADEXFtpProperties.TlsCipherSuite.tcSecureSuitesOnly
                        End If
                    End If
                    Me.CacheOriginalPropertyValue("TlsCipherSuites", RaiseChangeEvents)


                    m_UsePassive = m_FtpProfile.Passive
                    Me.CacheOriginalPropertyValue("UsePassive", RaiseChangeEvents)

                    m_UseClearCommandChannel = m_FtpProfile.UseClearCommandChannel
                    Me.CacheOriginalPropertyValue("UseClearCommandChannel", RaiseChangeEvents)

                    ' Each flag property is decoded from its own bit of Flags, mirroring how
                    ' ApplyUpdates sets and clears those bits.
                    m_IgnoreCertErrors = (m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IgnoreCertificateErrors)
                    Me.CacheOriginalPropertyValue("IgnoreCertErrors", RaiseChangeEvents)

                    m_IsFileCatalystServer = (m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.IsFileCatalystServer)
                    Me.CacheOriginalPropertyValue("IsFileCatalystServer", RaiseChangeEvents)

                    m_ForceUDP = (m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.ForceUDP)
                    Me.CacheOriginalPropertyValue("ForceUDP", RaiseChangeEvents)

                    m_UseCongestionControl = (m_FtpProfile.Flags And MELRADEXFtpProperties.MELRADEXFtpProperties_Flags.UseCongestionControl)
                    Me.CacheOriginalPropertyValue("UseCongestionControl", RaiseChangeEvents)

                    m_TargetTransferRate = m_FtpProfile.CongestionControlStrategy
                    Me.CacheOriginalPropertyValue("TargetTransferRate", RaiseChangeEvents)

                    m_ProxyType = m_FtpProfile.ProxyType
                    Me.CacheOriginalPropertyValue("ProxyType", RaiseChangeEvents)

                    m_ProxyName = m_FtpProfile.ProxyName
                    Me.CacheOriginalPropertyValue("ProxyName", RaiseChangeEvents)

                    m_ProxyPortNumber = m_FtpProfile.ProxyPort
                    Me.CacheOriginalPropertyValue("ProxyPortNumber", RaiseChangeEvents)

                    m_ProxyBypass = m_FtpProfile.ProxyBypass
                    Me.CacheOriginalPropertyValue("ProxyBypass", RaiseChangeEvents)

                    m_ProxyUserName = m_FtpProfile.ProxyUserName
                    Me.CacheOriginalPropertyValue("ProxyUserName", RaiseChangeEvents)

                    m_ProxyPassword = m_FtpProfile.ProxyPassword
                    Me.CacheOriginalPropertyValue("ProxyPassword", RaiseChangeEvents)
                End If

            Catch ex As Exception
                ' Load errors are reported but not rethrown, so callers such as the
                ' SelectedFtpProfile setter continue with whatever fields were loaded.
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            Finally
                ' Re-notified in Finally because its value depends on m_FtpSecurity, which both
                ' branches may have changed.
                Me.OnPropertyChanged("SecureControlsVisibility", True, False)
                cSPI.MELRADEXExit(iAL)
            End Try
        End Sub
        Public Overrides Function UpdateFolderItem(ArgClass As ZendaTec.ObjectChange) As TreeObjectItem
            Throw New NotSupportedException
        End Function
        ''' <summary>
        ''' Left empty; the only validation this class runs is ValidateProfile, called from
        ''' ApplyUpdates.
        ''' </summary>
        Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
        End Sub

        Protected Overrides Sub ValidateProperty(PropName As String)
        End Sub

        Private Sub CreateNewFtpProfile()
            Try

                m_FtpProfile = New FtpProfile
                With m_FtpProfile

                    ' The id is taken from the "FTPProfileId" control counter before the insert,
                    ' so the entity has its key and a default name, such as the message text
                    ' followed by that id, before it is saved.
                    .FtpProfileID = CInt(cSyncDBAccess.ControlNumIncrement("FTPProfileId", 1, False, 0, 0))
                    .ProfileName = SPI_Msg(1684) & .FtpProfileID.ToString

                    .ConnectionType = ZendaTec.MELRADEXFtpProperties.ConnectionType.ctFTP
                    ' Placeholder values for a plain FTP connection to the local host on port 21
                    ' in passive mode, with no certificate or proxy credentials.
                    .HostName = "127.0.0.1"
                    .Port = 21
                    .CertificateHash = ""
                    .CertificatePassword = ""
                    .CertificatePath = ""
                    .CertificateStoreLocation = 0
                    .CertificateStoreName = 0
                    .SSHFingerPrint = ""
                    .Passive = True

                    .Flags = 0
                    .AlterUser = SPIBaseW.UserAndMachineNames
                    .AlterDate = Date.UtcNow
                    .TlsProtocols = 3
                    .TlsCipherSuites = 0

                    .FtpSecurity = 0
                    .UseClearCommandChannel = False

                    .ProxyType = 0
                    .ProxyName = "127.0.0.1"
                    ' The proxy port copies the connection port already set above, giving 21.
                    .ProxyPort = .Port
                    .ProxyUserName = ""
                    .ProxyPassword = ""
                    .ProxyBypass = "<local>"

                    .ClientIdentifier = ""
                    .CongestionControlAggression = 0
                    .CongestionControlStrategy = 0
                    .Flags2 = 0
                    .LocalWorkingDirectory = ""

                End With
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            End Try
        End Sub
        Public Sub SetProxyCredentials()
            Try
                ' A modal credentials window owned by the main window asks for the proxy password,
                ' prefilled with the current proxy user name.
                Dim passwordEntryWindow As New CredentialsWindow
                passwordEntryWindow.Owner = Windows.Application.Current.MainWindow
                Dim strPassword As String
                strPassword = passwordEntryWindow.GetCredentials(ProxyUserName, Nothing, X509FindType.FindByThumbprint, "", TreeObjectType.FtpProxyServer)
                ' The result goes through the ProxyPassword setter, so it is trimmed and raises
                ' its change like a typed value.
                Me.ProxyPassword = strPassword
            Catch ex As Exception
                ' Failures are reported but not rethrown, leaving the stored password unchanged.
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            End Try
        End Sub
        Private Sub ValidateProfile()
            Dim iAL As Integer

            Try
                iAL = cSPI.MELRADEXEnter(ModuleName & ".ValidateProfile", CType(1, MELRADEXBase.EnterExitTraceLevels))
                ' ProfileName is the only property checked; the outcome is read afterwards through
                ' HasErrors in ApplyUpdates.
                Me.ValidateProfileName()
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            Finally
                cSPI.MELRADEXExit(iAL)
            End Try
        End Sub

        Private Sub ValidateProfileName()
            Try
                ' Any earlier name error is cleared first, so each validation run starts clean.
                Me.UpdatePropertyError("ProfileName", "")
                If String.IsNullOrEmpty(m_ProfileName) Then
                    'ProfileName cannot be blank
                    Me.UpdatePropertyError("ProfileName", "You must specify a unique profile name.")
                Else
                    ' The database is queried only when the name was edited; a loaded profile with
                    ' an unchanged name is not rechecked.
                    If m_ChangedHash.Contains("ProfileName") Then
                        Dim existingId As Integer = 0
                        ' The profile's own id is excluded so it does not clash with itself; with
                        ' no entity the id stays 0.
                        If m_FtpProfile IsNot Nothing Then existingId = m_FtpProfile.FtpProfileID
                        Using ctxSureSync As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                            ' Reports a clash when another row already has the name, for example
                            ' renaming profile 7 to "Backup" while profile 3 is named "Backup".
                            If EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From NameCheck In ctxSureSync.FtpProfiles.AsNoTracking() Where NameCheck.ProfileName = m_ProfileName AndAlso NameCheck.FtpProfileID <> existingId Select True).FirstOrDefault(), "NameInUse") Then
                                Me.UpdatePropertyError("ProfileName", SPI_Msg(6598) & SPI_Msg(5985))
                            End If
                        End Using
                    End If
                End If
            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex, Nothing, "", "")
                Throw
            End Try
        End Sub
    End Class
End Namespace
