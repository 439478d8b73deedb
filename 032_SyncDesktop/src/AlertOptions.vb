' Edits the global alert settings: SMTP profiles, alert definitions and the default alert filters
' that belong to a chosen default definition. SetOriginalValues copies the selected SmtpProfile
' and AlertDefn entities into private edit fields, and the bound properties change only those
' fields. ApplyUpdates validates the fields, copies the changed ones back to the entities by
' property name and saves them through an entity context. The create methods turn on wizard mode
' with a fresh entity flagged as new, so ApplyUpdates adds that entity instead of attaching it.
' The delete methods remove dependent definitions and filters before the entity itself, and lists
' are reloaded with no-tracking queries after saves and deletes.
Imports System.Collections.ObjectModel
Imports System.Security.Cryptography.X509Certificates
Imports SPIEMailLib
Imports WelreRix
Imports ZendaTec
Imports SPILicenseLib
Imports SPIStdBaseWLib
Imports ElvaVo
Imports SyncSQLDBLib

Namespace SyncDesktop
''' <summary>
''' One instance serves three property tabs (SMTP, definitions, default filters), and all of them
''' share the same edit fields and change hashes.
''' </summary>
Public Class AlertOptions
    Inherits TreeObjectItem

    Const ModuleName As String = "AlertOptions"

#Region "Constructor"

    ''' <summary>
    ''' Loads both lists first, so the collections are filled before any binding reads them, then
    ''' takes a snapshot with no entity selected.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Dim MethodName As String = ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            ' Load the AlertDefn's and SmtpProfile's
            LoadAlertDefinitions()
            LoadSMTPProfiles()

            ' Permissions is the sum of five PermissionGrantedFlags values, assigned before the
            ' snapshot.
            Permissions = MELRADEXEnums.PermissionGrantedFlags.SignedIntoLinkedAcct + MELRADEXEnums.PermissionGrantedFlags.LinkedAcctAdminRO _
                    + MELRADEXEnums.PermissionGrantedFlags.LinkedAcctAdminRW + MELRADEXEnums.PermissionGrantedFlags.OS_Admin _
                    + MELRADEXEnums.PermissionGrantedFlags.Purchased_Sync_Recover
            ' Both entities are still Nothing here, so SetOriginalValues takes its Else branches
            ' and resets every edit field, including the port and the TLS flag.
            SetOriginalValues()

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

#End Region

    ' --------------------- STATE VARIABLES ------------------- 

#Region "State Variables"

    ''' <summary>
    ''' The entities being edited. The m_ fields below are edit buffers, and they reach these
    ''' entities only in ApplyUpdates.
    ''' </summary>
    Dim m_SMTPProfile As SmtpProfile = Nothing
    Dim m_AlertDefn As AlertDefn = Nothing

    Private m_SMTPProfileName As String = ""
    Private m_SMTPAddress As String = ""
    ''' <summary>
    ''' This 25 and the True on the next line do not survive construction, because the constructor's
    ''' SetOriginalValues sets the port to 0 and TLS to False while no profile is selected.
    ''' </summary>
    Private m_SMTPPort As Integer = 25
    Private m_SMTPUseTLS As Boolean = True
    Private m_SMTPSenderName As String = ""
    Private m_SMTPSenderAddress As String = ""
    Private m_SMTPReplyAddress As String = ""
    Private m_SMTPUserName As String = ""
    Private m_SMTPPassword As String = ""

    ''' <summary>
    ''' Each Saved/Save id is a pending selection. The matching property getter moves it into the
    ''' live id on the first read outside wizard mode and then clears it.
    ''' </summary>
    Private m_SelectedSMTPProfileId As Guid = Guid.Empty
    Private m_SavedSelectedSMTPProfileId As Guid = Guid.Empty
    Private m_SelectedAlertDefnId As Guid = Guid.Empty
    Private m_SaveSelectedAlertDefnId As Guid = Guid.Empty

    Private m_AlertDefnAlertName As String = ""
    Private m_AlertDefnAlertAddress As String = ""
    Private m_AlertDefnSmtpProfileId As Guid = Guid.Empty

    ''' <summary>
    ''' These two flags decide whether ApplyUpdates calls Add (new) or Attach with Modified state
    ''' (existing) for each entity. They are set by the create methods and cleared after a save that
    ''' passes validation.
    ''' </summary>
    Private m_SMTPProfileIsNew As Boolean = False
    Private m_AlertDfnIsNew As Boolean = False

#End Region

#Region "Default Alert Filters"

    ''' <summary>
    ''' Filters for the default alert definition. The list is rebuilt by LoadDefaultAlertFilters and
    ''' is also checked by HasChanges.
    ''' </summary>
    Private m_SystemAlertFilters As New ObservableCollection(Of AlertFilterItem)
    Public ReadOnly Property AlertFilters As ObservableCollection(Of AlertFilterItem)
        Get
            Return m_SystemAlertFilters
        End Get

    End Property

    Private m_DefaultAlertDfnId As Guid = Guid.Empty
    Public Property DefaultAlertDefnId As Guid
        Get
            Return m_DefaultAlertDfnId
        End Get
        Set(value As Guid)
            ' When the value changes, the filter list is rebuilt for the new definition before the
            ' change is announced, so bindings see filters that match the new id.
            If value <> m_DefaultAlertDfnId Then
                m_DefaultAlertDfnId = value
                LoadDefaultAlertFilters()
                OnPropertyChanged(NameOf(DefaultAlertDefnId), True)
            End If
        End Set
    End Property

    Public Property SMTPProfileName As String
        Get
            Return m_SMTPProfileName
        End Get
        Set(value As String)
            ' The trimmed text is compared with the field, so "  Main " and "Main" count as the
            ' same value and raise no change.
            If Trim(value) <> m_SMTPProfileName Then
                m_SMTPProfileName = Trim(value)
                OnPropertyChanged(NameOf(SMTPProfileName))
            End If
        End Set
    End Property

    Public Property SMTPPort As Integer
        Get
            Return m_SMTPPort
        End Get
        Set(value As Integer)
            If value <> m_SMTPPort Then
                m_SMTPPort = value
                OnPropertyChanged(NameOf(SMTPPort))
            End If
        End Set
    End Property

    Public Property SMTPUseTLS As Boolean
        Get
            Return m_SMTPUseTLS
        End Get
        Set(value As Boolean)
            If value <> m_SMTPUseTLS Then
                m_SMTPUseTLS = value
                OnPropertyChanged(NameOf(SMTPUseTLS))
            End If
        End Set
    End Property

    Public Property SMTPSenderName As String
        Get
            Return m_SMTPSenderName
        End Get
        Set(value As String)
            If Trim(value) <> m_SMTPSenderName Then
                m_SMTPSenderName = Trim(value)
                OnPropertyChanged(NameOf(SMTPSenderName))
            End If
        End Set
    End Property

    Public Property SMTPSenderAddress As String
        Get
            Return m_SMTPSenderAddress
        End Get
        Set(value As String)
            If Trim(value) <> m_SMTPSenderAddress Then
                m_SMTPSenderAddress = Trim(value)
                OnPropertyChanged(NameOf(SMTPSenderAddress))
            End If
        End Set
    End Property

    Public Property SMTPReplyAddress As String
        Get
            Return m_SMTPReplyAddress
        End Get
        Set(value As String)
            If Trim(value) <> m_SMTPReplyAddress Then
                m_SMTPReplyAddress = Trim(value)
                OnPropertyChanged(NameOf(SMTPReplyAddress))
            End If
        End Set
    End Property

    Public Property SMTPUserName As String
        Get
            Return m_SMTPUserName
        End Get
        Set(value As String)
            ' Here the value is trimmed once up front, which gives the same result as the other
            ' setters that call Trim twice.
            value = Trim(value)
            If value <> m_SMTPUserName Then
                m_SMTPUserName = value
                OnPropertyChanged(NameOf(SMTPUserName))
            End If
        End Set
    End Property

    Public Property SMTPPassword As String
        Get
            Return m_SMTPPassword
        End Get
        Set(value As String)
            value = Trim(value)
            If value <> m_SMTPPassword Then
                m_SMTPPassword = value
                OnPropertyChanged(NameOf(SMTPPassword))
            End If
        End Set
    End Property

#End Region

    ' ------------------------------------------------------- 

#Region "Properties & Methods: TreeObjectItem-derived Properties & Routines"

    ''' <summary>
    ''' Changes to a filter item count as well, because filters keep their own change state outside
    ''' m_ChangedHash.
    ''' </summary>
    Public Overrides ReadOnly Property HasChanges As Boolean
        Get
            If MyBase.HasChanges Then Return True
            For Each i In m_SystemAlertFilters
                If i.HasChanges Then Return True
            Next

            Return False
        End Get
    End Property

    Public Property SMTPAddress As String
        Get
            Return m_SMTPAddress
        End Get
        Set(value As String)
            value = Trim(value)

            If value <> m_SMTPAddress Then
                m_SMTPAddress = value
                OnPropertyChanged(NameOf(SMTPAddress))
            End If
        End Set
    End Property


    Private ReadOnly m_SMTPProfiles As New ObservableCollection(Of SmtpProfile)
    Public ReadOnly Property SMTPProfiles As ObservableCollection(Of SmtpProfile)
        Get
            Return m_SMTPProfiles
        End Get

    End Property

    Public Property SelectedSMTPProfileId As Guid
        Get
            ' This consumes a pending selection. Outside wizard mode the first read copies the
            ' saved id into the live id and clears the saved id, so later reads return the live
            ' value. In wizard mode the saved id is held back.
            If m_SavedSelectedSMTPProfileId <> Guid.Empty AndAlso Not AsWizard Then
                m_SelectedSMTPProfileId = m_SavedSelectedSMTPProfileId
                m_SavedSelectedSMTPProfileId = Guid.Empty
            End If
            Return m_SelectedSMTPProfileId

        End Get
        Set(value As Guid)
            ' Raises a change for EnableSMTPDetailGrid as well, so the detail grid's enabled state
            ' is refreshed together with the selection.
            If value <> m_SelectedSMTPProfileId Then
                m_SelectedSMTPProfileId = value
                OnPropertyChanged(NameOf(SelectedSMTPProfileId), True)
                OnPropertyChanged(NameOf(EnableSMTPDetailGrid), True)
            End If
        End Set
    End Property

    Public Property SelectedSMTPProfile As SmtpProfile
        Get
            Return m_SMTPProfile
        End Get
        Set(value As SmtpProfile)
            ' Compares references, not profile contents.
            If value IsNot m_SMTPProfile Then
                m_SMTPProfile = value
                ' SetOriginalValues clears the whole change hash and reloads both profile and
                ' definition fields, so switching profiles also drops unapplied edits to the
                ' definition and to DefaultAlertDefnId.
                SetOriginalValues(, True)
                OnPropertyChanged(NameOf(SelectedSMTPProfile), True)
            End If
        End Set
    End Property


    Public Property AlertDefnAlertName As String
        Get
            Return m_AlertDefnAlertName
        End Get
        Set(value As String)
            If Trim(value) <> m_AlertDefnAlertName Then
                m_AlertDefnAlertName = Trim(value)
                OnPropertyChanged(NameOf(AlertDefnAlertName))
            End If
        End Set
    End Property

    Public Property AlertDefnAlertAddress As String
        Get
            Return m_AlertDefnAlertAddress
        End Get
        Set(value As String)
            If Trim(value) <> m_AlertDefnAlertAddress Then
                m_AlertDefnAlertAddress = Trim(value)
                OnPropertyChanged(NameOf(AlertDefnAlertAddress))
            End If
        End Set
    End Property

    ''' <summary>
    ''' One flags value backs both WriteToLog and SuppressEMail, and ApplyUpdates writes it to the
    ''' definition as a whole.
    ''' </summary>
    Private m_AlertDefnFlags As MFTEnums.AlertDefn_Flags

    Public Property WriteToLog As Boolean
        Get
            Return ((CInt(m_AlertDefnFlags) And MFTEnums.AlertDefn_Flags.Log) <> 0)
        End Get
        Set(value As Boolean)
            ' Works on a copy and changes only the Log bit. For example, with only SuppressEMail
            ' set, assigning True ORs in Log so both bits are set, and assigning False clears Log
            ' with And Not while SuppressEMail stays. A change is raised only if the bits actually
            ' differ.
            Dim NewFlags As MFTEnums.AlertDefn_Flags = m_AlertDefnFlags
            If value Then
                NewFlags = NewFlags Or MFTEnums.AlertDefn_Flags.Log
            Else
                NewFlags = NewFlags And Not MFTEnums.AlertDefn_Flags.Log
            End If
            If NewFlags <> m_AlertDefnFlags Then
                m_AlertDefnFlags = NewFlags
                OnPropertyChanged(NameOf(WriteToLog))
            End If
        End Set
    End Property


    Public Property SuppressEMail As Boolean
        Get
            Return ((CInt(m_AlertDefnFlags) And MFTEnums.AlertDefn_Flags.SuppressEMail) <> 0)
        End Get
        Set(value As Boolean)
            ' Same pattern as WriteToLog, but on the SuppressEMail bit only.
            Dim NewFlags As MFTEnums.AlertDefn_Flags = m_AlertDefnFlags
            If value Then
                NewFlags = NewFlags Or MFTEnums.AlertDefn_Flags.SuppressEMail
            Else
                NewFlags = NewFlags And Not MFTEnums.AlertDefn_Flags.SuppressEMail
            End If
            If NewFlags <> m_AlertDefnFlags Then
                m_AlertDefnFlags = NewFlags
                OnPropertyChanged(NameOf(SuppressEMail))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The profile that the edited definition will use. ValidateAlertSMTPProfileId rejects
    ''' Guid.Empty.
    ''' </summary>
    Public Property AlertDefnSmtpProfileId As Guid
        Get
            Return m_AlertDefnSmtpProfileId
        End Get
        Set(value As Guid)
            If value <> m_AlertDefnSmtpProfileId Then
                m_AlertDefnSmtpProfileId = value
                OnPropertyChanged(NameOf(AlertDefnSmtpProfileId))
            End If
        End Set
    End Property


    Public Property SelectedAlertDefnId As Guid
        Get
            ' Works the same way as SelectedSMTPProfileId. CreateAlertDefn saves the prior
            ' selection here, and ApplyUpdates later stores the saved definition's id so it is
            ' selected once wizard mode ends.
            If m_SaveSelectedAlertDefnId <> Guid.Empty AndAlso Not AsWizard Then
                m_SelectedAlertDefnId = m_SaveSelectedAlertDefnId
                m_SaveSelectedAlertDefnId = Guid.Empty
            End If
            Return m_SelectedAlertDefnId
        End Get
        Set(value As Guid)
            If value <> m_SelectedAlertDefnId Then
                m_SelectedAlertDefnId = value
                OnPropertyChanged(NameOf(SelectedAlertDefnId), True)
            End If
        End Set
    End Property

    Public Property SelectedAlertDefn As AlertDefn
        Get
            Return m_AlertDefn
        End Get
        Set(value As AlertDefn)
            ' Reassigning the same instance does nothing. A different instance triggers a fresh
            ' snapshot of all edit fields and refreshes EnableAlertDefnDetailGrid.
            If value IsNot m_AlertDefn Then
                m_AlertDefn = value
                SetOriginalValues(, True)
                OnPropertyChanged(NameOf(SelectedAlertDefn), True)
                OnPropertyChanged(NameOf(EnableAlertDefnDetailGrid), True)
            End If
        End Set
    End Property

    Private ReadOnly m_AlertDefinitions As New ObservableCollection(Of AlertDefn)
    Public ReadOnly Property AlertDefinitions As ObservableCollection(Of AlertDefn)
        Get
            Return m_AlertDefinitions
        End Get

    End Property

    Public ReadOnly Property AlertLevels As Dictionary(Of Integer, String)
        Get
            ' A new dictionary is built on every read, keyed by level value with display text from
            ' SPI_Msg.
            Dim ReturnList As New Dictionary(Of Integer, String)

            ReturnList.Add(90, SPI_Msg(852))
            ReturnList.Add(70, SPI_Msg(853))
            ReturnList.Add(50, SPI_Msg(854))
            ReturnList.Add(30, SPI_Msg(856))
            ReturnList.Add(10, SPI_Msg(1627))

            Return ReturnList
        End Get
    End Property

#End Region ' Properties & Methods: TreeObjectItem-derived Properties & Routines

    ''' <summary>
    ''' True in wizard mode, even before an entity exists, or when a profile is selected.
    ''' </summary>
    Public ReadOnly Property EnableSMTPDetailGrid As Boolean
        Get
            Return AsWizard OrElse m_SMTPProfile IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property EnableAlertDefnDetailGrid As Boolean
        Get
            Return AsWizard OrElse m_AlertDefn IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses PassedContext when one is given and leaves it open. Otherwise it creates its own
    ''' context and disposes it in Finally.
    ''' </summary>
    Public Overrides Sub ApplyUpdates(Optional ByVal PassedContext As SureSyncEntities = Nothing)
        Const ModuleName As String = NameOf(AlertOptions) & ".ApplyUpdates"
        Dim Trace As Integer
        Dim Context As SureSyncEntities = PassedContext

        Try
            Trace = cSPI.MELRADEXEnter(ModuleName)

            'Perform validation of the individual properties.
            If m_SMTPProfile IsNot Nothing Then
                ' Profile fields are validated only when a profile is selected. The Exit Sub below
                ' still runs Finally, where HasErrors blocks the post-save reset.
                ValidateSMTPProfile()

                If HasErrors Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6547) & vbCrLf & "{0}", [Error]))
                    RaisePropChngOnChangedPropertyErrors()
                    Exit Sub
                End If
            End If

            If m_AlertDefn IsNot Nothing Then
                ' The definition is checked after the profile, and any profile errors have already
                ' returned, so only definition errors can reach this point.
                ValidateAlertDefn()

                If HasErrors Then
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6548) & vbCrLf & "{0}", [Error]))
                    RaisePropChngOnChangedPropertyErrors()
                    Exit Sub
                End If
            End If

            ' No context is created when validation fails, so the early exits never open a
            ' database connection.
            If Context Is Nothing Then
                Context = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
            End If

            Dim ResetLastSmtpProfileId As Boolean = False, ResetLastAlertDfnId As Boolean = False
            Dim NewSmtpId As Boolean
            ' The keys are property names compared as plain strings, so renaming a property means
            ' updating its Case label. Keys with no matching Case are ignored.
            For Each key As String In m_ChangedHash.Keys.Cast(Of String)()
                Select Case key
                    ' Stores the new default id as a control value and points each filter whose
                    ' State is not 1 at the new definition. Filters with State 1 keep their
                    ' AlertDfnId.
                    Case "DefaultAlertDefnId"
                        cSyncDBAccess.ControlValueSet("AlertDefnId", m_DefaultAlertDfnId)

                        For Each af In m_SystemAlertFilters
                            If af.State <> CType(1, MFTEnums.AlertFilter_States) Then
                                af.AlertDfnId = m_DefaultAlertDfnId
                            End If
                        Next

                    Case "SMTPProfileName"
                        m_SMTPProfile.ProfileName = m_SMTPProfileName
                    Case "SMTPAddress"
                        m_SMTPProfile.SmtpAddress = m_SMTPAddress
                    Case "SMTPPort"
                        m_SMTPProfile.SmtpPort = m_SMTPPort
                    Case "SMTPUseTLS"
                        If m_SMTPUseTLS Then
                            ' TLS is a single bit in the profile's Flags, so other flag bits are
                            ' kept.
                            m_SMTPProfile.Flags = m_SMTPProfile.Flags Or ElvaVo.MFTEnums.SmtpProfile_Flags.UseTLSEncryption
                        Else
                            m_SMTPProfile.Flags = m_SMTPProfile.Flags And (Not ElvaVo.MFTEnums.SmtpProfile_Flags.UseTLSEncryption)
                        End If
                    Case "SMTPSenderName"
                        m_SMTPProfile.SenderName = m_SMTPSenderName
                    Case "SMTPSenderAddress"
                        m_SMTPProfile.SenderAddress = m_SMTPSenderAddress
                        If String.IsNullOrEmpty(m_SMTPReplyAddress) Then m_SMTPProfile.ReplyAddress = m_SMTPSenderAddress
                    Case "SMTPReplyAddress"
                        m_SMTPProfile.ReplyAddress = m_SMTPReplyAddress
                    Case "SMTPUserName"
                        ' The user name and password are stored in SmtpRegister1 and
                        ' SmtpRegister2.
                        m_SMTPProfile.SmtpRegister1 = m_SMTPUserName
                    Case "SMTPPassword"
                        m_SMTPProfile.SmtpRegister2 = m_SMTPPassword

                    Case "AlertDefnAlertName"
                        m_AlertDefn.AlertName = m_AlertDefnAlertName
                    Case "AlertDefnAlertAddress"
                        m_AlertDefn.AlertAddresses = m_AlertDefnAlertAddress
                    Case "AlertDefnSmtpProfileId"
                        m_AlertDefn.SMTPProfileId = m_AlertDefnSmtpProfileId
                    ' Both flag properties share one backing value, so either key writes the full
                    ' flags to the entity.
                    Case "WriteToLog", "SuppressEMail"
                        m_AlertDefn.Flags = CInt(m_AlertDefnFlags)
                End Select
            Next

            ' The audit stamp and the save flag are set whenever the entity exists, even if none
            ' of its fields changed.
            If m_SMTPProfile IsNot Nothing Then
                With m_SMTPProfile
                    .AlterDate = DateTime.UtcNow
                    .AlterUser = SPIBaseW.UserAndMachineNames
                End With
                ResetLastSmtpProfileId = True
            End If


            If m_AlertDefn IsNot Nothing Then
                With m_AlertDefn
                    .AlterDate = DateTime.UtcNow
                    .AlterUser = SPIBaseW.UserAndMachineNames
                End With
                ResetLastAlertDfnId = True
            End If

            ' Filters apply their updates into the same context, so the single SaveChanges below
            ' commits them with the profile and definition.
            For Each af In m_SystemAlertFilters
                If af.HasChanges Then
                    af.ApplyUpdates(Context)
                End If
            Next

            NewSmtpId = False

            ' New definitions are added. Existing ones come from no-tracking queries, so they are
            ' attached and marked Modified, which makes every column part of the update.
            If ResetLastAlertDfnId Then
                If m_AlertDfnIsNew Then
                    Context.AlertDefns.Add(m_AlertDefn)
                    m_AlertDefn.AlterDate = DateTime.UtcNow
                    m_AlertDefn.AlterUser = SPIBaseW.UserAndMachineNames

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_AlertDefn.ToString(), True)
                    End If
                Else
                    Context.AlertDefns.Attach(m_AlertDefn)
                    Context.Entry(m_AlertDefn).State = System.Data.Entity.EntityState.Modified

                    m_AlertDefn.AlterDate = DateTime.UtcNow
                    m_AlertDefn.AlterUser = SPIBaseW.UserAndMachineNames

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_AlertDefn.ToString(), True)
                    End If
                End If
            End If

            If ResetLastSmtpProfileId Then
                If m_SMTPProfileIsNew Then
                    ' NewSmtpId records that the profile was added, so it can be appended to
                    ' SMTPProfiles after the save.
                    Context.SmtpProfiles.Add(m_SMTPProfile)
                    m_SMTPProfile.AlterDate = DateTime.UtcNow
                    m_SMTPProfile.AlterUser = SPIBaseW.UserAndMachineNames
                    NewSmtpId = True

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Adding: " & m_SMTPProfile.ToString(), True)
                    End If
                Else
                    Context.SmtpProfiles.Attach(m_SMTPProfile)
                    Context.Entry(m_SMTPProfile).State = System.Data.Entity.EntityState.Modified
                    m_SMTPProfile.AlterDate = DateTime.UtcNow
                    m_SMTPProfile.AlterUser = SPIBaseW.UserAndMachineNames

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Updating: " & m_SMTPProfile.ToString(), True)
                    End If
                End If
            End If

            ' One SaveChanges commits the control-value-driven filter edits, the definition and
            ' the profile together.
            cSyncDBAccess.SaveChanges(Context)

            ' Setting Nothing and then the saved instance makes the IsNot check in the setter pass
            ' both times, so SetOriginalValues runs again against the saved definition after the
            ' list is reloaded.
            Dim restoreSelectedAlertDefn As AlertDefn = m_AlertDefn
            SelectedAlertDefn = Nothing
            LoadAlertDefinitions()
            SelectedAlertDefn = restoreSelectedAlertDefn

            ' Raised before the filters are reloaded from the database, so filter items are
            ' rebuilt from saved rows.
            OnPropertyChanged(NameOf(DefaultAlertDefnId), True)
            LoadDefaultAlertFilters()

            ' Appends the added profile to the bound list before SetOriginalValues below, and
            ' before the Finally block reloads the list from the database.
            If NewSmtpId Then
                SMTPProfiles.Add(m_SMTPProfile)
            End If

            SetOriginalValues(, True)
            If m_AlertDefn IsNot Nothing Then
            End If

            If m_SMTPProfile IsNot Nothing Then
            End If


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            ' Only a context created here is disposed. A context passed in by the caller stays
            ' open for the caller.
            If PassedContext Is Nothing AndAlso Context IsNot Nothing Then
                Context.Dispose()
                Context = Nothing
            End If

            ' Finally also runs after the validation exits above. HasErrors is then True, so
            ' wizard mode, the new-item flags and the selection stay as they are.
            If Not HasErrors Then
                ' Wizard mode must be off before SelectedSMTPProfileId and SelectedAlertDefnId are
                ' read again, because their getters restore the saved ids only outside wizard
                ' mode.
                m_AsWizard = False
                m_SMTPProfileIsNew = False
                m_AlertDfnIsNew = False

                If m_SMTPProfile IsNot Nothing Then
                    ' The id is read before the profile list is reloaded, and reselection goes
                    ' through the setter so the detail grid's enabled state is refreshed as well.
                    Dim LastSMTPId As Guid = m_SMTPProfile.SMTPProfileId
                    LoadSMTPProfiles()
                    SelectedSMTPProfileId = LastSMTPId
                End If

                If m_AlertDefn IsNot Nothing Then
                    ' Parks the saved definition's id as a pending selection and clears the live
                    ' id. The SelectedAlertDefnId change that follows makes the binding read the
                    ' getter, which restores the id.
                    m_SaveSelectedAlertDefnId = m_AlertDefn.AlertDefnId
                    m_SelectedAlertDefnId = Guid.Empty
                    OnPropertyChanged(NameOf(AlertDefinitions), True)
                    OnPropertyChanged(NameOf(SelectedAlertDefnId), True)
                    OnPropertyChanged(NameOf(AlertDefnAlertName), True)
                End If

                OnPropertyChanged(NameOf(AsWizard), True)
                OnPropertyChanged(NameOf(HasChanges), True)
            End If

            cSPI.MELRADEXExit(Trace)
        End Try
    End Sub

    ''' <summary>
    ''' Wizards are not run through this item. The create methods set wizard mode directly instead.
    ''' </summary>
    Public Overrides Function RunWizard(ByRef WizNav As WizardNavigation) As Object
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' This override always returns False. Deletions go through DeleteSMTPProfile and
    ''' DeleteAlertDefn instead.
    ''' </summary>
    Public Overrides Function DeleteItem(Optional ByVal ForceDelete As Boolean = False, Optional ByVal PassedContext As SureSyncEntities = Nothing) As Boolean
        Const ModuleName As String = NameOf(AlertOptions) & ".DeleteItem"
        Dim Trace As Integer

        DeleteItem = False
        Try
            Trace = cSPI.MELRADEXEnter(ModuleName)
            ' Nothing to delete for now.
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try
    End Function

    ''' <summary>
    ''' Nothing is done here when a database update completes.
    ''' </summary>
    Public Overrides Sub DbUpdateCompleted(UpdatePerformed As UpdateType, Optional SkipObjectChanges As Boolean = False)
    End Sub

    ''' <summary>
    ''' Folder updates do not apply to this item.
    ''' </summary>
    Public Overrides Function UpdateFolderItem(ArgClass As ObjectChange) As TreeObjectItem
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Sets the edit fields from the selected entities and caches them as the originals. Both
    ''' change hashes are cleared first, so anything not applied yet is discarded for both entities
    ''' at once.
    ''' </summary>
    Protected Overrides Sub SetOriginalValues(Optional ByVal IsNewItem As Boolean = False, Optional ByVal RaiseChangeEvents As Boolean = False)
        Const MethodName As String = ModuleName & "." & NameOf(AlertOptions.SetOriginalValues)
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)
            m_OriginalHash.Clear()
            m_ChangedHash.Clear()

            If m_SMTPProfile IsNot Nothing Then
                m_SMTPProfileName = m_SMTPProfile.ProfileName
                CacheOriginalPropertyValue(NameOf(SMTPProfileName), RaiseChangeEvents)
                m_SMTPAddress = m_SMTPProfile.SmtpAddress
                CacheOriginalPropertyValue(NameOf(SMTPAddress), RaiseChangeEvents)
                m_SMTPPort = m_SMTPProfile.SmtpPort
                CacheOriginalPropertyValue(NameOf(SMTPPort), RaiseChangeEvents)
                ' Any nonzero result of the And becomes True, so the TLS box reflects that single
                ' bit.
                m_SMTPUseTLS = CBool(m_SMTPProfile.Flags And ElvaVo.MFTEnums.SmtpProfile_Flags.UseTLSEncryption)
                CacheOriginalPropertyValue(NameOf(SMTPUseTLS), RaiseChangeEvents)
                m_SMTPSenderName = m_SMTPProfile.SenderName
                CacheOriginalPropertyValue(NameOf(SMTPSenderName), RaiseChangeEvents)
                m_SMTPSenderAddress = m_SMTPProfile.SenderAddress
                CacheOriginalPropertyValue(NameOf(SMTPSenderAddress), RaiseChangeEvents)
                m_SMTPReplyAddress = m_SMTPProfile.ReplyAddress
                CacheOriginalPropertyValue(NameOf(SMTPReplyAddress), RaiseChangeEvents)
                m_SMTPUserName = m_SMTPProfile.SmtpRegister1
                CacheOriginalPropertyValue(NameOf(SMTPUserName), RaiseChangeEvents)
                m_SMTPPassword = m_SMTPProfile.SmtpRegister2
                CacheOriginalPropertyValue(NameOf(SMTPPassword), RaiseChangeEvents)
            Else
                ' With no profile selected, the fields are blanked and change notifications are
                ' forced so bound controls clear. Only the sender and reply addresses are cached
                ' as originals in this branch.
                m_SMTPProfileName = ""
                OnPropertyChanged(NameOf(SMTPProfileName), True)
                m_SMTPAddress = ""
                OnPropertyChanged(NameOf(SMTPAddress), True)
                m_SMTPPort = 0
                OnPropertyChanged(NameOf(SMTPPort), True)
                m_SMTPUseTLS = False
                OnPropertyChanged(NameOf(SMTPUseTLS), True)
                m_SMTPSenderName = ""
                OnPropertyChanged(NameOf(SMTPSenderName), True)
                m_SMTPSenderAddress = ""
                CacheOriginalPropertyValue(NameOf(SMTPSenderAddress), RaiseChangeEvents)
                m_SMTPReplyAddress = ""
                CacheOriginalPropertyValue(NameOf(SMTPReplyAddress), RaiseChangeEvents)
                m_SMTPUserName = ""
                OnPropertyChanged(NameOf(SMTPUserName), True)
                m_SMTPPassword = ""
                OnPropertyChanged(NameOf(SMTPPassword), True)
            End If

            If m_AlertDefn IsNot Nothing Then
                m_AlertDefnAlertName = m_AlertDefn.AlertName
                CacheOriginalPropertyValue(NameOf(AlertDefnAlertName), RaiseChangeEvents)
                m_AlertDefnAlertAddress = m_AlertDefn.AlertAddresses
                CacheOriginalPropertyValue(NameOf(AlertDefnAlertAddress), RaiseChangeEvents)
                m_AlertDefnSmtpProfileId = m_AlertDefn.SMTPProfileId
                CacheOriginalPropertyValue(NameOf(AlertDefnSmtpProfileId), RaiseChangeEvents)
                ' Both flag properties are cached from this one value, so each has an original to
                ' compare against later.
                m_AlertDefnFlags = CType(m_AlertDefn.Flags, MFTEnums.AlertDefn_Flags)
                CacheOriginalPropertyValue(NameOf(WriteToLog), RaiseChangeEvents)
                CacheOriginalPropertyValue(NameOf(SuppressEMail), RaiseChangeEvents)
            Else
                ' Zero clears both the Log and the SuppressEMail bits, so both check boxes read
                ' False.
                m_AlertDefnFlags = 0
                OnPropertyChanged(NameOf(WriteToLog), True)
                OnPropertyChanged(NameOf(SuppressEMail), True)
                m_AlertDefnAlertName = ""
                OnPropertyChanged(NameOf(AlertDefnAlertName), True)
                m_AlertDefnAlertAddress = ""
                OnPropertyChanged(NameOf(AlertDefnAlertAddress), True)
                m_AlertDefnSmtpProfileId = Guid.Empty
                OnPropertyChanged(NameOf(AlertDefnSmtpProfileId), True)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try
    End Sub


    ''' <summary>
    ''' Nothing is checked per tab or per property. All validation runs in ApplyUpdates through
    ''' ValidateSMTPProfile and ValidateAlertDefn.
    ''' </summary>
    Public Overrides Sub ValidateInput(TabType As UIPropertyTabs)
    End Sub

    Protected Overrides Sub ValidateProperty(PropName As String)
    End Sub

#Region "Private Routines"

    ''' <summary>
    ''' Rebuilds AlertFilters for the default definition: one item per stored filter plus a new item
    ''' for each remaining filter type in the range, sorted by filter type.
    ''' </summary>
    Private Sub LoadDefaultAlertFilters()

        Const MethodName As String = ModuleName & "." & NameOf(AlertOptions.LoadDefaultAlertFilters)
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            ' The list is cleared before the empty-id check, so an empty default id leaves no
            ' filters. The Exit Sub still runs Finally.
            m_SystemAlertFilters.Clear()
            Dim ReturnList As New List(Of AlertFilterItem)
            If m_DefaultAlertDfnId = Guid.Empty Then Exit Sub

            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' Only rows for the default definition with ScheduleId and RelationId both 0 are
                ' loaded, read without change tracking.
                Dim q = EntityHelper.ExecuteLinqQuery(
                    Description:="SystemFilters",
                    LinqFunction:=Function() (From r In db.AlertFilters.AsNoTracking
                                      Where r.AlertDefnId = m_DefaultAlertDfnId AndAlso r.ScheduleId = 0 AndAlso r.RelationId = 0
                                      Order By r.FilterType
                                      Select r Distinct).ToList()
                    )
                For Each f In q
                    ReturnList.Add(New AlertFilterItem(Nothing, Me, f, True))
                Next
            End Using

            Dim FilterTypes As New List(Of MFTEnums.AlertFilter_FilterTypes)
            ' Steps through the filter types from DataLoss to Client, skipping none and everything
            ' from RsrchDVD to FilterDataBase inclusive.
            For i As MFTEnums.AlertFilter_FilterTypes = MFTEnums.AlertFilter_FilterTypes.DataLoss To MFTEnums.AlertFilter_FilterTypes.Client
                If i = MFTEnums.AlertFilter_FilterTypes.none Then
                    Continue For
                ElseIf i >= MFTEnums.AlertFilter_FilterTypes.RsrchDVD AndAlso i <= MFTEnums.AlertFilter_FilterTypes.FilterDataBase Then
                    Continue For
                Else
                    ' Adds the types that have no stored row. For example, if only a DataLoss row
                    ' exists, every other type in range gets a new item and DataLoss keeps its
                    ' stored one.
                    If ReturnList.Count = 0 Then
                        FilterTypes.Add(i)
                    ElseIf Not (From f In ReturnList
                                Where f.AlertFilterType = i).Any Then
                        FilterTypes.Add(i)
                    End If
                End If
            Next

            For Each FilterType In FilterTypes
                ' The new items are created for the default definition with 0 for the other two
                ' ids, matching the rows the query above selects.
                ReturnList.Add(New AlertFilterItem(Nothing, Me, FilterType, m_DefaultAlertDfnId, 0, 0, True))
            Next

            ' Sorted again because the stored items and the new items were added in two separate
            ' passes.
            ReturnList = (From f In ReturnList Order By f.AlertFilterType Select f).ToList

            For Each f In ReturnList
                m_SystemAlertFilters.Add(f)
            Next

        Catch ex As Exception
            ' Failures are reported but not rethrown, so the filter list may be left partly filled
            ' or empty.
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

    ' --------------------- SMTP Profile Routines ------------------- 

    Private Sub ValidateSMTPProfile()

        ' Runs every profile check in turn. Each check clears its own error first, so errors from
        ' earlier attempts do not linger, and HasErrors reflects only this pass.
        Const MethodName As String = NameOf(AlertOptions) & ".ValidateSMTPProfile"
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            ValidateProfileName()
            ValidateSMTPAddress()
            ValidateSMTPSenderName()
            ValidateSMTPSenderAddress()
            ValidateSMTPReplyAddress()
            ValidateCredentials()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

    Private Sub ValidateProfileName()
        Try
            ' The name must be non-empty. Uniqueness is checked only when the name is in
            ' m_ChangedHash, so an existing profile saved under its own name does not match
            ' itself.
            UpdatePropertyError(NameOf(SMTPProfileName), "")
            If String.IsNullOrEmpty(m_SMTPProfileName) Then
                UpdatePropertyError(NameOf(SMTPProfileName), "You must specify a unique profile name.")
            ElseIf m_ChangedHash.Contains(NameOf(SMTPProfileName)) Then
                ' Any profile row with the same name counts as a duplicate, and the check opens a
                ' separate short-lived context.
                Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    If EntityHelper.ExecuteLinqQuery(Of Boolean)(
                        Description:="AlreadyExists",
                        LinqFunction:=Function() ((From r In db.SmtpProfiles.AsNoTracking Where r.ProfileName = m_SMTPProfileName).FirstOrDefault() IsNot Nothing)
                        ) Then
                        UpdatePropertyError(NameOf(SMTPProfileName), SPI_Msg(6549) & SPI_Msg(5985))
                        Exit Sub
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Exceptions here are reported and not rethrown, so ApplyUpdates goes on with whatever
            ' errors were set before the failure.
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    Private Sub ValidateSMTPAddress()
        Try
            UpdatePropertyError(NameOf(SMTPAddress), "")
            ' Only emptiness is checked. No host or IP format check is done.
            If String.IsNullOrEmpty(m_SMTPAddress) Then
                UpdatePropertyError(NameOf(SMTPAddress), "You must specify a SMTP server domain or IP address.")
                Exit Sub
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub ValidateSMTPSenderName()
        Try
            UpdatePropertyError(NameOf(SMTPSenderName), "")
            ' The sender name is required. The error text comes from SPI_Msg.
            If String.IsNullOrEmpty(m_SMTPSenderName) Then
                UpdatePropertyError(NameOf(SMTPSenderName), SPI_Msg(2544))
                Exit Sub
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub ValidateSMTPSenderAddress()
        Try
            UpdatePropertyError(NameOf(SMTPSenderAddress), "")
            ' The address must be non-empty and pass SendEMail.IsValidEMailFormat.
            If String.IsNullOrEmpty(m_SMTPSenderAddress) Then
                UpdatePropertyError(NameOf(SMTPSenderAddress), "You must set the sender's e-mail address. ")
            Else
                If Not SendEMail.IsValidEMailFormat(m_SMTPSenderAddress) Then
                    UpdatePropertyError(NameOf(SMTPSenderAddress), "The sender's e-mail address is not in a valid format. ")
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub ValidateSMTPReplyAddress()
        Try
            UpdatePropertyError(NameOf(SMTPReplyAddress), "")
            ' The reply address is optional. It is checked only when present, since an empty reply
            ' falls back to the sender in ApplyUpdates.
            If Not String.IsNullOrEmpty(m_SMTPReplyAddress) Then
                If Not SendEMail.IsValidEMailFormat(m_SMTPReplyAddress) Then _
                   UpdatePropertyError(NameOf(SMTPReplyAddress), "The reply e-mail address is not in a valid format. ")
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub ValidateCredentials()
        Try
            UpdatePropertyError(NameOf(SMTPUserName), "")
            UpdatePropertyError(NameOf(SMTPPassword), "")

            ' Both values go through SPICrypto.Symmetric.TranslateFrom before the length test, so
            ' the checks apply to the translated text.
            Dim LocalUserName As String = SPICrypto.Symmetric.TranslateFrom(m_SMTPUserName, 1)
            Dim LocalPassword As String = SPICrypto.Symmetric.TranslateFrom(m_SMTPPassword, 2)

            ' The two values must be both empty or both set. For example, user "bob" with an empty
            ' password puts the error on SMTPPassword, and the reverse puts it on SMTPUserName.
            If Len(LocalPassword) > 0 AndAlso Len(LocalUserName) = 0 Then
                UpdatePropertyError(NameOf(SMTPUserName), "You must specify a user name. ")
            End If

            If Len(LocalUserName) > 0 AndAlso Len(LocalPassword) = 0 Then
                UpdatePropertyError(NameOf(SMTPPassword), "You must specify a password. ")
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    ' --------------------- AlertDefn Routines ------------------- 

    Private Sub ValidateAlertDefn()

        ' Runs the name, recipient and profile-id checks. As with profiles, each check clears its
        ' own error before testing.
        Const MethodName As String = NameOf(AlertOptions) & "." & NameOf(ValidateAlertDefn)
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            ValidateAlertName()
            ValidateAlertAddress()
            ValidateAlertSMTPProfileId()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

    Private Sub ValidateAlertName()
        Try
            UpdatePropertyError(NameOf(AlertDefnAlertName), "")
            If String.IsNullOrEmpty(m_AlertDefnAlertName) Then
                UpdatePropertyError(NameOf(AlertDefnAlertName), "You must specify a unique name for this Alert Profile")
            ElseIf m_ChangedHash.Contains(NameOf(AlertDefnAlertName)) Then
                ' The uniqueness check works like ValidateProfileName, but against
                ' AlertDefns.AlertName.
                Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    If EntityHelper.ExecuteLinqQuery(Of Boolean)(
                        Description:="AlreadyExists",
                        LinqFunction:=Function() ((From r In db.AlertDefns.AsNoTracking Where r.AlertName = m_AlertDefnAlertName).FirstOrDefault() IsNot Nothing)
                        ) Then
                        UpdatePropertyError(NameOf(AlertDefnAlertName), SPI_Msg(6550) & SPI_Msg(5985))
                        Exit Sub
                    End If
                End Using
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    Private Sub ValidateAlertAddress()
        Try
            UpdatePropertyError(NameOf(AlertDefnAlertAddress), "")
            ' Recipients may be split by commas or semicolons.
            If String.IsNullOrEmpty(m_AlertDefnAlertAddress) Then
                UpdatePropertyError(NameOf(AlertDefnAlertAddress), "You must specify the recipient's address")
                Exit Sub
            Else
                Dim AllNames As String() = Replace(m_AlertDefnAlertAddress, ",", ";").Split(";"c)
                Dim CleanNames = (From fn In AllNames
                            Select fn.Trim).ToList

                For Each Source In CleanNames
                    If Not String.IsNullOrEmpty(Source) Then
                        If Not SendEMail.IsValidEMailFormat(Source) Then
                            UpdatePropertyError(NameOf(AlertDefnAlertAddress), String.Format("The recipient's e-mail address {0} is not in a valid format. ", Source))
                            Exit Sub
                        End If
                    End If
                Next
                m_AlertDefnAlertAddress = String.Join(";", CleanNames)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    Private Sub ValidateAlertSMTPProfileId()
        Try
            UpdatePropertyError(NameOf(AlertDefnSmtpProfileId), "")
            ' A definition must reference a profile. Guid.Empty is the "none chosen" value that
            ' CreateAlertDefn starts with.
            If m_AlertDefnSmtpProfileId = Guid.Empty Then
                UpdatePropertyError(NameOf(AlertDefnSmtpProfileId), "You must select an SMTP Profile. ")
                Exit Sub
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

#End Region   ' Private Routines

#Region "Public Methods"

    ''' <summary>
    ''' Opens a credentials window owned by the main window and passes the current user name in. The
    ''' returned values go through the setters, which trim them and raise a change only when a value
    ''' differs.
    ''' </summary>
    Public Sub SetSMTPServerCredentials()
        Try
            Dim LoadCredWindow As New CredentialsWindow
            LoadCredWindow.Owner = System.Windows.Application.Current.MainWindow
            Dim NewUserName As String = SMTPUserName
            Dim FindType As X509FindType = X509FindType.FindByThumbprint
            Dim NewThumbPrint As String = ""
            Dim NewPassword As String = LoadCredWindow.GetCredentials(NewUserName, Nothing, FindType, NewThumbPrint, TreeObjectType.SMTPServer)
            SMTPUserName = NewUserName
            SMTPPassword = NewPassword
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts a new profile in wizard mode. The entity gets a new id and defaults, and it is added
    ''' to the database only when ApplyUpdates succeeds.
    ''' </summary>
    Public Sub CreateSMTPProfile()
        Const MethodName As String = NameOf(AlertOptions) & ".CreateSMTPProfile"
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)
            m_AsWizard = True
            m_SMTPProfileIsNew = True
            OnPropertyChanged(NameOf(AsWizard), True)

            ' The selection is cleared before the new entity is assigned to the field directly,
            ' bypassing SelectedSMTPProfile, so the setter's snapshot is not triggered early.
            SelectedSMTPProfileId = Guid.Empty
            m_SMTPProfile = New SmtpProfile

            With m_SMTPProfile
                'Set up defaults
                .ProfileName = SPI_Msg(6551)
                .SMTPProfileId = Guid.NewGuid
                .Flags = 0
                .ReplyAddress = ""
                .SenderAddress = ""
                .SenderName = ""
                .SmtpAddress = ""
                .SmtpPort = 25
                .SmtpRegister1 = ""
                .SmtpRegister2 = ""
            End With

            ' The snapshot caches the default name as the original, and then the name field is
            ' cleared. The field therefore starts empty, differs from its original, and must be
            ' filled before ValidateProfileName passes.
            SetOriginalValues(, True)
            SMTPProfileName = ""
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged(NameOf(EnableSMTPDetailGrid), True)
            cSPI.MELRADEXExit(Trace)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, deletes the definitions that use the profile, together with their
    ''' filters, then the profile. It then clears the edit fields and reloads definitions, since
    ''' some may be gone.
    ''' </summary>
    Public Sub DeleteSMTPProfile()
        Dim DeleteSMTPId As Guid = Guid.Empty

        Try
            cSPI.MELRADEXEnter(ModuleName & "." & NameOf(AlertOptions.DeleteSMTPProfile))

            If m_SMTPProfile IsNot Nothing AndAlso g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6552), m_SMTPProfile.ProfileName)) Then
                DeleteSMTPId = m_SMTPProfile.SMTPProfileId

                ' Dependent definitions and filters are removed first, in their own context and
                ' save, before the profile row is removed.
                DeleteAlertDefsBySmtpId(m_SMTPProfile.SMTPProfileId)

                Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                    ' The profile came from a no-tracking load or was created in memory, so it is
                    ' attached before Remove.
                    db.SmtpProfiles.Attach(m_SMTPProfile)
                    db.SmtpProfiles.Remove(m_SMTPProfile)

                    If cSPI.cMELRADEXLog.LogIsActive Then
                        cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_SMTPProfile.ToString(), True)
                    End If

                    cSyncDBAccess.SaveChanges(db)
                End Using

                ' The bound list is updated in memory rather than reloaded, and the field is
                ' cleared so SetOriginalValues blanks the SMTP fields.
                SMTPProfiles.Remove(m_SMTPProfile)
                m_SMTPProfile = Nothing

                SetOriginalValues(, True)
                LoadAlertDefinitions()

                SelectedSMTPProfileId = Guid.Empty
            End If

            If DeleteSMTPId <> Guid.Empty Then
            End If

        Catch ex As Exception
            ' Failures are reported and not rethrown, so a partial delete leaves the UI lists as
            ' they were at the point of failure.
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts a new definition in wizard mode, with a new id, zero flags and no profile. It is
    ''' saved only by ApplyUpdates.
    ''' </summary>
    Public Sub CreateAlertDefn()

        Const MethodName As String = NameOf(AlertOptions) & "." & NameOf(CreateAlertDefn)
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            m_AsWizard = True
            m_AlertDfnIsNew = True
            OnPropertyChanged(NameOf(AsWizard), True)

            ' The current selection is kept as pending, and the getter holds it back while
            ' AsWizard is True.
            m_SaveSelectedAlertDefnId = m_SelectedAlertDefnId
            SelectedAlertDefnId = Guid.Empty
            m_AlertDefn = New AlertDefn

            With m_AlertDefn
                .AlertAddresses = ""
                .AlertDefnId = Guid.NewGuid
                .AlertName = SPI_Msg(6551)
                .Flags = 0
                .SMTPProfileId = Guid.Empty
            End With

            ' As in CreateSMTPProfile, the default name becomes the cached original and the field
            ' is then cleared, so a name must be entered.
            SetOriginalValues(, True)
            AlertDefnAlertName = ""

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
            Throw
        Finally
            OnPropertyChanged(NameOf(EnableAlertDefnDetailGrid), True)
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

    ''' <summary>
    ''' After confirmation, deletes the selected definition and its filters, and clears the
    ''' default-definition control value if it pointed here.
    ''' </summary>
    Public Sub DeleteAlertDefn()
        Try
            cSPI.MELRADEXEnter(ModuleName & "." & NameOf(AlertOptions.DeleteAlertDefn))

            If m_AlertDefn IsNot Nothing AndAlso g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6553), m_AlertDefn.AlertName)) Then
                ' Clears the stored default when it is this definition, so the control value is
                ' not left pointing at a deleted row.
                If m_DefaultAlertDfnId = m_AlertDefn.AlertDefnId Then
                    cSyncDBAccess.ControlValueSet("AlertDefnId", Guid.Empty.ToString)
                End If

                ' Filters are deleted by raw SQL in their own context before the definition row is
                ' removed.
                DeleteAlertFiltersByAlertDefId(m_AlertDefn.AlertDefnId)

                ' A definition still flagged as new exists only in memory, so it has no row to
                ' delete.
                If Not m_AlertDfnIsNew Then
                    Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                        ' The definition comes from an AsNoTracking query, so it is attached
                        ' before Remove.
                        db.AlertDefns.Attach(m_AlertDefn)
                        db.AlertDefns.Remove(m_AlertDefn)

                        If cSPI.cMELRADEXLog.LogIsActive Then
                            cSPI.cMELRADEXLog.InsertMsg("Deleting: " & m_AlertDefn.ToString(), True)
                        End If

                        cSyncDBAccess.SaveChanges(db)
                    End Using
                End If

                ' Removed from the bound list in memory. SetOriginalValues then refreshes the edit
                ' fields.
                AlertDefinitions.Remove(m_AlertDefn)
                SetOriginalValues(, True)

                SelectedAlertDefnId = Guid.Empty
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads every definition, sorted by AlertName and read without tracking, which is why later
    ''' updates must Attach them.
    ''' </summary>
    Private Sub LoadAlertDefinitions()

        Try
            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)

                Dim Q = EntityHelper.ExecuteLinqQuery(
                    Description:="DefnList",
                    LinqFunction:=Function() (From r In db.AlertDefns.AsNoTracking Order By r.AlertName Select r).ToList
                    )

                ' The list is cleared only after the query returns, so a failed query leaves the
                ' previous contents in place.
                m_AlertDefinitions.Clear()
                For Each r In Q
                    m_AlertDefinitions.Add(r)
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same as LoadAlertDefinitions but for profiles, and with no ordering, so the list keeps the
    ''' order the query returns.
    ''' </summary>
    Private Sub LoadSMTPProfiles()

        Try
            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                Dim Q = EntityHelper.ExecuteLinqQuery(
                    Description:="ProfileList",
                    LinqFunction:=Function() (From r In db.SmtpProfiles.AsNoTracking Select r).ToList
                    )
                m_SMTPProfiles.Clear()
                For Each r In Q
                    m_SMTPProfiles.Add(r)
                Next
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

#End Region

#Region "TabItems"

    Private ReadOnly m_AlertTabItems As New List(Of PropTabItem)

    Public ReadOnly Property AlertTabItems As List(Of PropTabItem)
        Get
            ' The three tabs are built once, on first read, and cached. The SMTP tab starts
            ' selected, and each tab points back to this object.
            If m_AlertTabItems.Count = 0 Then
                Dim AlertTabItem As New PropTabItem(PropTabItem.UIPropertyTabs.GlobalAlertSMTP)
                AlertTabItem.MFTObject = Me
                AlertTabItem.IsSelected = True
                m_AlertTabItems.Add(AlertTabItem)

                AlertTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalAlertDefn)
                AlertTabItem.MFTObject = Me
                m_AlertTabItems.Add(AlertTabItem)

                AlertTabItem = New PropTabItem(PropTabItem.UIPropertyTabs.GlobalAlertDefaultFilters)
                AlertTabItem.MFTObject = Me
                m_AlertTabItems.Add(AlertTabItem)
            End If

            Return m_AlertTabItems
        End Get
    End Property

#End Region

#Region "Private Delete Methods"

    ''' <summary>
    ''' Removes every definition that uses the given profile, deleting each one's filters by SQL
    ''' before RemoveRange, and commits in one SaveChanges.
    ''' </summary>
    Private Sub DeleteAlertDefsBySmtpId(ByVal SmtpId As Guid)
        Const MethodName As String = NameOf(AlertOptions) & "." & NameOf(DeleteAlertDefsBySmtpId)
        Dim Trace As Integer

        Try
            Trace = cSPI.MELRADEXEnter(MethodName)

            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                ' This query is tracked, unlike the list loads, so RemoveRange can delete the
                ' returned entities without an Attach.
                Dim AlertDefns = EntityHelper.ExecuteLinqQuery(
                 Description:="DefnsForProfile",
                 LinqFunction:=Function() (From r In db.AlertDefns
                                   Where r.SMTPProfileId = SmtpId
                                   Select r).ToList
                )
                ' Filters go first, one SQL command per definition, with the id bound as parameter
                ' @P0.
                For Each DfnId In AlertDefns
                    cSyncDBAccess.ExecuteSqlCommand(db, "Delete AlertFilters Where AlertDefnId=@P0 ", DfnId.AlertDefnId)
                Next
                db.AlertDefns.RemoveRange(AlertDefns)
                cSyncDBAccess.SaveChanges(db)
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.MELRADEXExit(Trace)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes all filters for one definition with a single parameterized SQL command. Errors are
    ''' reported and not rethrown.
    ''' </summary>
    Private Sub DeleteAlertFiltersByAlertDefId(AlertDefId As Guid)
        Try
            Using db = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted)
                cSyncDBAccess.ExecuteSqlCommand(db, "Delete AlertFilters Where AlertDefnId=@P0 ", AlertDefId)
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

    End Sub

#End Region

End Class

End Namespace
