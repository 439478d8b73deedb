' Shows a modal WPF dialog that lets the user pick a SQL database configuration from a recent-use
' list, or enter a server, database, optional failover partner and path to open, initialize or
' create one, and returns the chosen configuration row to the caller. OpenOrCreateDatabase stores
' the SyncSQLDB, binds the window to itself and blocks in ShowDialog. The button handlers switch
' between the list panel and the entry panel and set the m_CreatingDB and m_InitDb mode flags that
' later steps read. cmdContinue_Click validates the input, runs CreateDBWorker on a background
' task when creating or initializing, and then UpdateConfigRecord finds, updates or adds the
' DBConfig row and closes the window. The busy properties drive a bound busy indicator whose
' elapsed time a one-second timer refreshes, and the progress properties marshal their change
' notifications to the UI thread.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports WelreRix
Imports System.IO
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports SPILicenseLib
Imports SPIStdBaseWLib
Imports LandaRia
Imports SPICommonSource
Imports System.Windows.Forms

Partial Public Class OpenDatabase : Inherits Window : Implements INotifyPropertyChanged
   Const ModuleName As String = "OpenDatabase"
   ''' <summary>
   ''' Set only by OpenOrCreateDatabase before the dialog is shown; every handler and the DbMRUList
   ''' binding read configuration through it, so the window must not be shown by any other route.
   ''' </summary>
   Private m_SyncDb As SyncSQLDB
   ''' <summary>
   ''' The row handed back when ShowDialog returns. It is set by a list selection or by
   ''' UpdateConfigRecord, and cmdCancel_Click clears it to Nothing.
   ''' </summary>
   Private m_ConfigToReturn As SureSyncDBConfig.DBConfigRow
   ''' <summary>
   ''' Mode flags: m_CreatingDB is True after Create, m_InitDb is True after Init, and both are
   ''' False for Open Other, Back, Remove and on load. Validation, the background worker and
   ''' UpdateConfigRecord all branch on them.
   ''' </summary>
   Private m_CreatingDB As Boolean
   Private m_InitDb As Boolean
   ''' <summary>
   ''' Credential values from the credentials dialog. They are copied into a config row only when
   ''' m_Register1 is non-empty, and every panel switch clears them.
   ''' </summary>
   Private m_Register1 As String
   Private m_Register2 As String
   Private m_Register4 As String
   Private m_DBAccount As String
   ''' <summary>
   ''' Default certificate search used when no existing config row supplies one;
   ''' cmdCredentials_Click reloads it from a matching row.
   ''' </summary>
   Private m_CertFindType As System.Security.Cryptography.X509Certificates.X509FindType = 
               System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeExpired
   Private m_CertMatchValue As String = ""
   ''' <summary>
   ''' DBDateZero means no busy period has started yet, so BusyElapsedMessage stays empty until the
   ''' first one.
   ''' </summary>
   Private m_BusyStartTime As Date = DBDateZero
   Private WithEvents m_BusyElapsedTimer As New Timers.Timer(1000)    'Use timer to refresh busy message.
                                                                      'Really should only have to do once a second.
   Private m_BusyCancelRequested As Boolean
   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' Bound list of recent databases, read straight from the SyncSQLDB so the combo shows its
   ''' current contents.
   ''' </summary>
   Public ReadOnly Property DbMRUList As ObservableCollection(Of DbMRUItem)
      Get
         Return m_SyncDb.DbMRUList
      End Get
   End Property

#Region "Busy Indicator Events and Proeprties"

   Private _BusyTaskMessage As String = ""
   ''' <summary>
   ''' Setting a non-empty message puts the dialog into the busy state and setting "" ends it;
   ''' UpdateConfigRecord clears it in its Finally block, so every busy period ends there.
   ''' </summary>
   Public Property BusyTaskMessage As String
      Get
         Return _BusyTaskMessage
      End Get
      Set(value As String)
         ' Re-setting the same text returns early, so it neither logs again, restarts the timer
         ' nor raises PropertyChanged.
         If value = _BusyTaskMessage Then Exit Property
         _BusyTaskMessage = value
         If cSPI.cMELRADEXLog.LogIsActive Then
            cSPI.cMELRADEXLog.InsertMsg($"BusyTaskMessage={_BusyTaskMessage}", True, True)
         End If

         'This new state will be busy if a busy message is specified.
         Dim NewBusy = Len(_BusyTaskMessage) > 0
         'We can start the busy indicator and set its busy message.
         If NewBusy <> BusyIndicator.IsBusy Then
            BusyProgressMessage = ""    'Force reset when going busy
            ' Only a change between idle and busy gets here. A second non-empty message while
            ' already busy keeps the original start time and the running timer; clearing to ""
            ' stops the timer and wipes both progress texts before IsBusy drops.
            If NewBusy Then
               ' Each busy period measures its elapsed time from now, and the timer refreshes it.
               m_BusyStartTime = Date.UtcNow
               m_BusyElapsedTimer.Enabled = True
            Else
               m_BusyElapsedTimer.Enabled = False
               BusyProgressMessage = ""      'Clear messages on busy completion
               BusyProgressNoWrap = ""
            End If
            'Tell WPF binding we have transitioned To IsBusy State.
            BusyIndicator.IsBusy = NewBusy
         End If

         ' Raised on every real change, including message changes while the busy state stays the
         ' same.
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyTaskMessage)))
      End Set
   End Property

   Private _BusyProgressMessage As String = ""
   Public Property BusyProgressMessage As String
      Get
         Return _BusyProgressMessage
      End Get
      Set(value As String)
         If _BusyProgressMessage = value Then Exit Property
         If cSPI.cMELRADEXLog.LogIsActive AndAlso Len(value) > 0 Then cSPI.cMELRADEXLog.InsertMsg($"BusyProgressMessage={value}", True, True)

         _BusyProgressMessage = value

         ' The setter may be called from the background creation task. Dispatcher.Invoke is
         ' synchronous, so the caller waits until the UI thread has handled the notification.
         If Dispatcher.CheckAccess() Then
            'The current thread owns the dispatcher, so just make the call.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyProgressMessage)))
         Else
            'The current thread Is a background thread, so use the main thread's dispatcher to update the UI.
            Dispatcher.Invoke(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyProgressMessage))))
         End If
      End Set
   End Property

   Private _BusyProgressNoWrap As String = ""
   Public Property BusyProgressNoWrap As String
      Get
         Return _BusyProgressNoWrap
      End Get
      Set(value As String)
         If _BusyProgressNoWrap = value Then Exit Property
         If cSPI.cMELRADEXLog.LogIsActive AndAlso Len(value) > 0 Then cSPI.cMELRADEXLog.InsertMsg($"BusyProgressNoWrap={value}", True, True)

         _BusyProgressNoWrap = value

         ' Same thread handling as BusyProgressMessage: direct on the UI thread, otherwise a
         ' blocking Invoke on the window's dispatcher.
         If Dispatcher.CheckAccess() Then
            'The current thread owns the dispatcher, so just make the call.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyProgressNoWrap)))
         Else
            'The current thread Is a background thread, so use the main thread's dispatcher to update the UI.
            Dispatcher.Invoke(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyProgressNoWrap))))
         End If
      End Set
   End Property

   Private _BusyCancelVisibility As Visibility = Visibility.Collapsed

   ''' <summary>
   ''' Every assignment, including one with the current value, resets m_BusyCancelRequested and
   ''' raises PropertyChanged, because there is no equality check here.
   ''' </summary>
   Public Property BusyCancelVisibility As Visibility
      Get
         Return _BusyCancelVisibility
      End Get
      Set(value As Visibility)
         'Before changing visibility, we always want to reset cancel requested flag.
         m_BusyCancelRequested = False
         UpdateBusyCancelVisibility(value)
      End Set
   End Property

   Private Delegate Sub SetBusyCancelVisibilityDelegate(value As Visibility)

   Private Sub UpdateBusyCancelVisibility(value As Visibility)
      ' Runs SetBusyCancelVisibility on the UI thread at Normal priority and blocks until it
      ' finishes, so the setter can be called from any thread.
      Dispatcher.Invoke(DispatcherPriority.Normal, New SetBusyCancelVisibilityDelegate(AddressOf SetBusyCancelVisibility), value)
   End Sub

   Private Sub SetBusyCancelVisibility(value As Visibility)
      _BusyCancelVisibility = value
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyCancelVisibility)))
   End Sub

   ''' <summary>
   ''' Inside a VB Get, assigning to the property name sets the return value. The text is computed
   ''' fresh on each read, which is why the timer only needs to raise PropertyChanged.
   ''' </summary>
   Public ReadOnly Property BusyElapsedMessage As String
      Get
         'Once we have initialized the busy start time, display the elapsed time.
         If m_BusyStartTime > DBDateZero Then
            BusyElapsedMessage = $"Elapsed {RoundSeconds(Date.UtcNow - m_BusyStartTime, 1)}"
         Else
            BusyElapsedMessage = ""
         End If
      End Get
   End Property


#End Region 'Busy Indicator properties

   ''' <summary>
   ''' Entry point for callers. It returns the selected or created DBConfigRow, or Nothing on cancel
   ''' or error, and passes the account and Register4 values gathered by the credentials dialog back
   ''' through the ByRef arguments.
   ''' </summary>
   Friend Function OpenOrCreateDatabase(ByRef DBAccount As String, ByRef Register4 As String,
                                        SQLDB As SyncSQLDB) As SureSyncDBConfig.DBConfigRow
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".OpenOrCreateDatabase"
      Dim Whence As Integer
      ' Stays Nothing if anything before the assignment below throws, because the Catch only
      ' reports the error.
      OpenOrCreateDatabase = Nothing      'Preset to failure
      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         m_SyncDb = SQLDB
         ' The XAML bindings, such as DbMRUList and the busy texts, resolve against this window.
         DataContext = Me
         ' Blocks until a handler closes the window; m_ConfigToReturn holds whatever the handlers
         ' left there.
         ShowDialog()
         OpenOrCreateDatabase = m_ConfigToReturn
         DBAccount = m_DBAccount
         Register4 = m_Register4
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         ' The value returned by MELRADEXEnter is passed back here in every handler's Finally, so
         ' each enter is paired with an exit even on early Exit Sub or an exception.
         cSPI.MELRADEXExit(Whence)
      End Try          'Catch excep
   End Function

   Private Sub EnableControls()
      ' Continue needs a non-blank database name and server. In create mode the path must also end
      ' in .mdf, compared lower-cased, so "D:\Data\Hub.MDF" passes and "D:\Data\Hub" does not. The
      ' failover box is not required.
      cmdContinue.IsEnabled = Len(Trim(txtDbName.Text)) > 0 AndAlso
                              Len(Trim(txtServerName.Text)) > 0 AndAlso
                              (Not m_CreatingDB OrElse 
                               Trim(txtDBPath.Text).ToLower().EndsWith(".mdf"))
      ' The create-only panel, which holds the path entry, is shown just in create mode.
      If m_CreatingDB Then
         panelCreate.Visibility = Visibility.Visible
      Else
         panelCreate.Visibility = Visibility.Collapsed
      End If
   End Sub

   Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      m_SyncDb.DisplayHelpTopic("1")
   End Sub

   ''' <summary>
   ''' Applies the theme to the window and to panelOptions immediately after the XAML is built.
   ''' </summary>
   Friend Sub New()
      InitializeComponent()
      SyncSQLDB.g_WPFThemes.SetWindowToTheme(Me)
      SyncSQLDB.g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
   End Sub

   ''' <summary>
   ''' Switches to the entry panel in create mode with all fields and credentials cleared, so
   ''' nothing from an earlier attempt carries over.
   ''' </summary>
   Private Sub cmdCreate_Click(sender As Object, e As RoutedEventArgs) Handles cmdCreate.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdCreate_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         ' These flags decide whether cmdContinue_Click runs CreateDBWorker with a path check.
         m_CreatingDB = True
         m_InitDb = False
         txtDbName.Text = ""
         txtDBPath.Text = ""
         txtServerName.Text = ""
         txtFailServerName.Text = ""
         m_Register1 = ""
         m_Register2 = ""
         panelSelectList.Visibility = Visibility.Collapsed
         panelOpen.Visibility = Visibility.Visible
         txtServerName.Focus()
         EnableControls()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Same reset as Create, but with m_InitDb set. The existing database is initialized without a
   ''' path, and cmdContinue_Click blanks the path box.
   ''' </summary>
   Private Sub cmdInit_Click(sender As Object, e As RoutedEventArgs) Handles cmdInit.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdInit_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         m_CreatingDB = False
         m_InitDb = True
         txtDbName.Text = ""
         txtDBPath.Text = ""
         txtServerName.Text = ""
         txtFailServerName.Text = ""
         m_Register1 = ""
         m_Register2 = ""
         panelSelectList.Visibility = Visibility.Collapsed
         panelOpen.Visibility = Visibility.Visible
         txtServerName.Focus()
         EnableControls()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Shared by both cancel buttons. Clearing m_ConfigToReturn makes OpenOrCreateDatabase return
   ''' Nothing.
   ''' </summary>
   Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click, cmdCancelOpt.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".Cancel_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         m_ConfigToReturn = Nothing
         DialogResult = False
         Close()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Returns to the recent-database list and leaves both modes off. The text boxes keep their
   ''' contents, but the credentials are dropped.
   ''' </summary>
   Private Sub cmdBack_Click(sender As Object, e As RoutedEventArgs) Handles cmdBack.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdBack_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         m_Register1 = ""
         m_Register2 = ""
         panelSelectList.Visibility = Visibility.Visible
         panelOpen.Visibility = Visibility.Collapsed
         m_CreatingDB = False
         m_InitDb = False
         comboDatabases.Focus()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Every dialog opens on the list panel in plain open mode.
   ''' </summary>
   Private Sub OpenDatabase_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".OpenDatabase_Loaded"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         SyncSQLDB.g_WPFThemes.SetWindowToTheme(Me)
         panelSelectList.Visibility = Visibility.Visible
         panelOpen.Visibility = Visibility.Collapsed
         m_CreatingDB = False
         m_InitDb = False
         comboDatabases.Focus()
         ' The busy border tracks 80% of the window width; a 600-pixel window gives a 480-pixel
         ' border. OpenDatabase_SizeChanged keeps it in step after this.
         borderBusy.Width = Me.ActualWidth * 0.8
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Picking a recent database finishes the dialog at once, with no Continue step.
   ''' </summary>
   Private Sub comboDatabases_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboDatabases.SelectionChanged
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".comboDatabases_SelectionChanged"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)

         ' SelectedIndex is -1 when the selection is cleared, and there is nothing to look up
         ' then.
         If comboDatabases.SelectedIndex = -1 Then Exit Sub
         Dim itemDb = CType(comboDatabases.SelectedItem, DbMRUItem)
         ' Instance and database names are matched case-insensitively through ToUpperInvariant, so
         ' "sql01\HUB" matches "SQL01\hub".
         Dim cfg = (From c In m_SyncDb.SyncDBConfig.DBConfig
                    Where c.SQLInstanceName.ToUpperInvariant = itemDb.SQLInstanceName.ToUpperInvariant AndAlso
                          c.DatabaseName.ToUpperInvariant = itemDb.DatabaseName.ToUpperInvariant).FirstOrDefault
         If cfg Is Nothing Then
            cfg = (From c In m_SyncDb.SyncDBConfig.DBConfig
                   Where c.SQLInstanceName.ToUpperInvariant = itemDb.SQLInstanceName.ToUpperInvariant AndAlso
                         c.DatabaseName.ToUpperInvariant = itemDb.DatabaseName.ToUpperInvariant).FirstOrDefault
         End If
         ' With no matching row, the exception goes to the Catch, the error is reported and the
         ' dialog stays open without a result.
         If cfg Is Nothing Then Throw New ApplicationException("DBConfig record was not found for hub.")
         ' Set before Close so that OpenOrCreateDatabase returns this row.
         m_ConfigToReturn = cfg
         Close()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try          'Catch excep
   End Sub

   ''' <summary>
   ''' Plain open mode: fields and credentials are cleared and neither creation nor initialization
   ''' will run.
   ''' </summary>
   Private Sub cmdOpenOther_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpenOther.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdOpenOther_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         m_CreatingDB = False
         m_InitDb = False
         txtDbName.Text = ""
         txtDBPath.Text = ""
         txtServerName.Text = ""
         txtFailServerName.Text = ""
         m_Register1 = ""
         m_Register2 = ""
         panelSelectList.Visibility = Visibility.Collapsed
         panelOpen.Visibility = Visibility.Visible
         txtServerName.Focus()
         EnableControls()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Shared by all four text boxes so that the Continue button and the create panel update on
   ''' every keystroke.
   ''' </summary>
   Private Sub txtDbName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDbName.TextChanged, txtFailServerName.TextChanged, txtServerName.TextChanged, txtDBPath.TextChanged
      EnableControls()
   End Sub

   ''' <summary>
   ''' Opens the credentials dialog for the entered server and database and seeds it from any
   ''' existing config row with those names.
   ''' </summary>
   Private Sub cmdCredentials_Click(sender As Object, e As RoutedEventArgs) Handles cmdCredentials.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdCredentials_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         ' The trimmed text is written back into the boxes, so the lookup below and later steps
         ' see the same values.
         txtServerName.Text = Trim(txtServerName.Text)
         If Len(txtServerName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a SQL Server Instance before you can set credentials. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         txtDbName.Text = Trim(txtDbName.Text)
         If Len(txtDbName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a SQL Database Name before you can set credentials. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         'See if this configuration already exists.
         Dim CfgToUpdate As SureSyncDBConfig.DBConfigRow
         ' A case-insensitive match on server and database picks the row whose certificate
         ' settings and Register1 seed the dialog.
         CfgToUpdate = (From c In m_SyncDb.SyncDBConfig.DBConfig
                        Where c.SQLInstanceName.ToUpperInvariant = txtServerName.Text.ToUpperInvariant AndAlso
                              c.DatabaseName.ToUpperInvariant = txtDbName.Text.ToUpperInvariant).FirstOrDefault
         If CfgToUpdate Is Nothing Then
            CfgToUpdate = (From c In m_SyncDb.SyncDBConfig.DBConfig
                           Where c.SQLInstanceName.ToUpperInvariant = txtServerName.Text.ToUpperInvariant AndAlso
                                 c.DatabaseName.ToUpperInvariant = txtDbName.Text.ToUpperInvariant).FirstOrDefault
         End If
         ' With no row, the certificate search falls back to FindByTimeExpired with an empty match
         ' value.
         If CfgToUpdate Is Nothing Then
            m_CertFindType = Security.Cryptography.X509Certificates.X509FindType.FindByTimeExpired
            m_CertMatchValue = ""
         Else
            m_CertFindType = CType(CfgToUpdate.CertFindType, Security.Cryptography.X509Certificates.X509FindType)
            m_CertMatchValue = CfgToUpdate.CertMatchValue
         End If

         Dim dlgCredentials As New CredentialsWindow
         dlgCredentials.Owner = Me
         Dim register1 As String = ""
         If CfgToUpdate IsNot Nothing Then register1 = CfgToUpdate.Register1
         m_Register4 = Nothing      'Register4 only applies to Hub and Siphon databases. Init before calling credentials dialog.
         ' The current certificate settings, m_DBAccount and m_Register4 are handed to the dialog
         ' along with register1, and its return value becomes the second credential.
         Dim register2 As String = dlgCredentials.GetCredentials(register1, Me, m_CertFindType, m_CertMatchValue, m_DBAccount, m_Register4)
         ' Stored credentials change only when register1 is non-empty after the call. Otherwise
         ' the earlier m_Register1 and m_Register2 stay, and later steps leave the row's
         ' credentials unchanged.
         If Len(register1) > 0 Then
            m_Register1 = register1
            m_Register2 = register2
         End If
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         'We lose the state of credentials entry. So reload the screen for whatever.
         EnableControls()
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

#Region "BusyIndicator Functions"

   ''' <summary>
   ''' A Timers.Timer without a synchronizing object fires on a thread-pool thread, so this
   ''' notification is raised off the UI thread, once a second while busy.
   ''' </summary>
   Private Sub m_BusyElapsedTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_BusyElapsedTimer.Elapsed
      'Callback from timer event as a tread. Tell WPF binding to refresh our status message.
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(BusyElapsedMessage)))
   End Sub

   ''' <summary>
   ''' Runs on a thread-pool thread through Task.Run and receives copies of the text-box values, so
   ''' it never touches controls.
   ''' </summary>
   Private Sub CreateDBWorker(SQLInstanceName As String,
                              DatabaseName As String,
                              DatabasePath As String,
                              FailoverServer As String)
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".CreateDBWorker"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)

         ' Cleared first so a failure from an earlier attempt does not block this one.
         m_BusyCancelRequested = False
         Dim DBPw1 As String         'Prevent license disposition
         ' The SPILicense scope covers only the TranslateFrom call and is disposed before the
         ' database work starts.
         Using SafeMELRADEX As New SPILicense(cSPI)
            DBPw1 = SPICrypto.Symmetric.TranslateFrom(m_Register4, 2)
         End Using
         ' Me is passed in. The progress properties of this window can safely be set from this
         ' background thread because they marshal their notifications.
         m_SyncDb.CreateNewDatabase(SQLInstanceName, DatabaseName, DatabasePath, m_DBAccount, DBPw1, FailoverServer, Me)
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
         ' The failure is recorded instead of rethrown; UpdateConfigRecord then sees the flag and
         ' leaves the configuration untouched.
         m_BusyCancelRequested = True
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Called on the UI thread after any background work. It finds, updates or adds the DBConfig row
   ''' for the entered server and database and closes the dialog on success; on every other path the
   ''' dialog stays open for correction.
   ''' </summary>
   Private Sub UpdateConfigRecord()
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".UpdateConfigRecord"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)

         ' A failed create or initialize ends here and leaves the dialog open; the Finally still
         ' clears the busy state.
         If (m_CreatingDB OrElse m_InitDb) AndAlso m_BusyCancelRequested Then Exit Sub

         ' This replaces any row left in m_ConfigToReturn by an earlier step with the
         ' case-insensitive match for the current text.
         m_ConfigToReturn =
            (From c In m_SyncDb.SyncDBConfig.DBConfig
             Where c.SQLInstanceName.ToUpperInvariant = txtServerName.Text.ToUpperInvariant AndAlso
                   c.DatabaseName.ToUpperInvariant = txtDbName.Text.ToUpperInvariant).FirstOrDefault
         If m_ConfigToReturn Is Nothing Then
            m_ConfigToReturn =
               (From c In m_SyncDb.SyncDBConfig.DBConfig
                Where c.SQLInstanceName.ToUpperInvariant = txtServerName.Text.ToUpperInvariant AndAlso
                      c.DatabaseName.ToUpperInvariant = txtDbName.Text.ToUpperInvariant).FirstOrDefault
         End If

         If m_ConfigToReturn IsNot Nothing Then
            'A config record for this possible connection already exists.
            Dim CfgToUpdate = m_ConfigToReturn
            ' The row was found by server and database name, so in plain open mode the failover
            ' partner decides. With an existing SQL01/Hub row whose failover is SQL02, entering
            ' SQL01/hub with SQL02 updates in place, while entering SQL03 goes to the confirmation
            ' below.
            If m_CreatingDB OrElse m_InitDb OrElse
               (txtDbName.Text.Equals(CfgToUpdate.DatabaseName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                txtServerName.Text.Equals(CfgToUpdate.SQLInstanceName, StringComparison.InvariantCultureIgnoreCase) AndAlso
                txtFailServerName.Text.Equals(CfgToUpdate.FailoverPartner, StringComparison.InvariantCultureIgnoreCase)) Then
               'This either was added earlier, or the DB Name and Server Name have not changed.
               CfgToUpdate.DatabaseName = txtDbName.Text
               CfgToUpdate.SQLInstanceName = txtServerName.Text
               CfgToUpdate.FailoverPartner = txtFailServerName.Text
               If Len(m_Register1) > 0 Then
                  CfgToUpdate.Register1 = m_Register1
                  CfgToUpdate.Register2 = m_Register2
                  CfgToUpdate.CertFindType = m_CertFindType
                  CfgToUpdate.CertMatchValue = m_CertMatchValue
               End If
               Me.Close()
               Exit Sub
            End If

            ' Changing an existing row's connection needs the user's confirmation and freshly
            ' entered credentials; declining or lacking credentials leaves the dialog open.
            CfgToUpdate = Nothing     'The user is electing to update the existing configuration with a different connection
            'See if they are sure they want to do this. They will need to enter new database credentials.
            If Not (m_CreatingDB OrElse m_InitDb OrElse
                    SyncSQLDB.g_WPFThemes.DisplayConfirm("This change will update the existing record for the hub. Do you want to continue? ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True)) Then
               Exit Sub
            End If
            ' The row's old credentials are not carried over to a changed connection, so an empty
            ' m_Register1 stops the update here.
            If Len(m_Register1) = 0 Then
               SyncSQLDB.g_WPFThemes.DisplayAlert("You must sent new database credentials if you update a database configuration. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
               Exit Sub
            End If

            CfgToUpdate = m_ConfigToReturn
            CfgToUpdate.DatabaseName = txtDbName.Text
            CfgToUpdate.SQLInstanceName = txtServerName.Text
            CfgToUpdate.FailoverPartner = txtFailServerName.Text
            If Len(m_Register1) > 0 Then
               CfgToUpdate.Register1 = m_Register1
               CfgToUpdate.Register2 = m_Register2
               CfgToUpdate.CertFindType = m_CertFindType
               CfgToUpdate.CertMatchValue = m_CertMatchValue
            End If
            Me.Close()
            Exit Sub

         Else
            ' The new row gets a fresh Guid, zero flags and a UTC access time. The default
            ' certificate subject is built from the local computer name; for computer HUB01 it
            ' starts "CN=MELRADEXSureSync-HUB01". Entered credentials replace these defaults.
            m_ConfigToReturn = m_SyncDb.SyncDBConfig.DBConfig.NewDBConfigRow
            With m_ConfigToReturn
               .DatabaseName = txtDbName.Text
               .SQLInstanceName = txtServerName.Text
               .FailoverPartner = txtFailServerName.Text
               .DBConfigId = Guid.NewGuid
               .Flags = 0
               .LastAccess = Date.UtcNow
               .Register1 = ""
               .Register2 = ""
               .CertFindType = 2
               Dim CertMachineName = "MELRADEXSureSync-" & SPIStdBaseWLib.MachineName.LocalMachine.ComputerName
               .CertMatchValue = $"CN={CertMachineName}, O=Example Corp"
               If Len(m_Register1) > 0 Then
                  .Register1 = m_Register1
                  .Register2 = m_Register2
                  .CertFindType = m_CertFindType
                  .CertMatchValue = m_CertMatchValue
               End If
            End With
            ' The row is added only to the in-memory table. This method does not call
            ' SaveSyncDbConfig, unlike cmdRemove_Click.
            m_SyncDb.SyncDBConfig.DBConfig.AddDBConfigRow(m_ConfigToReturn)
            Me.Close()
         End If

      Catch ex As Exception
         ' The error is annotated and rethrown, so cmdContinue_Click's Catch reports it.
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         ' Ends the busy state on every exit path, including the early exits that keep the dialog
         ' open; in plain open mode the message is already "" and the setter returns immediately.
         BusyTaskMessage = ""
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

#End Region 'BusyIndicator Functions

   ''' <summary>
   ''' Keeps the window on screen after a resize and keeps the busy border at 80% of the new width.
   ''' </summary>
   Private Sub OpenDatabase_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
      GalbeTec.WPFScreen.FitOntoScreen(Me, e)
      borderBusy.Width = e.NewSize.Width * 0.8
   End Sub

   ''' <summary>
   ''' Deletes the config row for the entered server and database, saves the configuration and
   ''' returns to the list.
   ''' </summary>
   Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdRemove_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)
         txtServerName.Text = Trim(txtServerName.Text)
         If Len(txtServerName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a SQL Server Instance before you can set credentials. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         txtDbName.Text = Trim(txtDbName.Text)
         If Len(txtDbName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a SQL Database Name before you can set credentials. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         'See if this configuration already exists.
         Dim CfgToDel = (From c In m_SyncDb.SyncDBConfig.DBConfig
                         Where c.SQLInstanceName.ToUpperInvariant = txtServerName.Text.ToUpperInvariant AndAlso
                               c.DatabaseName.ToUpperInvariant = txtDbName.Text.ToUpperInvariant).FirstOrDefault

         If CfgToDel Is Nothing Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("Teh database is not present in the configuration file and cannot be deleted. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         ' DataRow.Delete marks the row deleted, and the save that follows writes the change out.
         CfgToDel.Delete()
         ' After the save, the entry panel gives way to the list panel with modes and credentials
         ' cleared.
         m_SyncDb.SaveSyncDbConfig(Nothing)   'We are not creating a structure change report.
         SyncSQLDB.g_WPFThemes.DisplayAlert($"'{txtServerName.Text} has been deleted. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

         m_Register1 = ""
         m_Register2 = ""
         panelSelectList.Visibility = Visibility.Visible
         panelOpen.Visibility = Visibility.Collapsed
         m_CreatingDB = False
         m_InitDb = False
         comboDatabases.Focus()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try
   End Sub

   ''' <summary>
   ''' Async Sub so the UI thread stays free while CreateDBWorker runs; after the Await the code
   ''' continues on the UI thread, where UpdateConfigRecord can read the text boxes.
   ''' </summary>
   Private Async Sub cmdContinue_Click(sender As Object, e As RoutedEventArgs) Handles cmdContinue.Click
      Dim ModuleName As String
      ModuleName = NameOf(OpenDatabase) & ".cmdContinue_Click"
      Dim Whence As Integer

      Try
         Whence = cSPI.MELRADEXEnter(ModuleName, MELRADEXBase.EnterExitTraceLevels.Normal)

         ' All four boxes are trimmed in place, so the checks, the worker copies and the row
         ' fields use the same values.
         txtDbName.Text = Trim(txtDbName.Text)
         txtDBPath.Text = Trim(txtDBPath.Text)
         txtServerName.Text = Trim(txtServerName.Text)
         txtFailServerName.Text = Trim(txtFailServerName.Text)
         If Len(txtServerName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a SQL Server Instance Name. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         If Len(txtDbName.Text) = 0 Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a Database Name. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         ' The failover partner is optional, but when given it must differ from the main instance,
         ' ignoring case.
         If Len(txtFailServerName.Text) > 0 AndAlso
            txtFailServerName.Text.Equals(txtServerName.Text, StringComparison.InvariantCultureIgnoreCase) Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("The Failover Partner Server cannot be the same as the SQL Server Instance Name. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         If Len(txtDBPath.Text) = 0 AndAlso m_CreatingDB Then
            SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a path for your new database. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If
         ' NewDBConfigRow creates a detached row, which UpdateConfigRecord reassigns from its own
         ' lookup.
         If m_ConfigToReturn Is Nothing Then m_ConfigToReturn = m_SyncDb.SyncDBConfig.DBConfig.NewDBConfigRow
         If m_CreatingDB Then
            ' Mid is 1-based, so this requires a drive-letter form: "D:\Data\Hub.mdf" passes,
            ' while "\\srv\share\Hub.mdf" or "Hub.mdf" is rejected.
            If Len(txtDBPath.Text) < 3 OrElse Mid(txtDBPath.Text, 2, 1) <> ":" Then
               SyncSQLDB.g_WPFThemes.DisplayAlert("You must specify a new database path that is a local drive path to the SQL Server. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
               txtDBPath.Focus()
               Exit Sub
            End If
            If Not txtDBPath.Text.ToLower().EndsWith(".mdf") Then
               SyncSQLDB.g_WPFThemes.DisplayAlert("Your SQL database file name must have a file extension of '.mdf'. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
               txtDBPath.Focus()
               Exit Sub
            End If
            BusyTaskMessage = "Creating and initializing a new database..."
         End If
         ' Initialization targets an existing database, so any typed path is discarded before the
         ' worker gets its copy.
         If m_InitDb Then
            txtDBPath.Text = ""
            BusyTaskMessage = "Initializing an existing database..."
         End If
         If m_CreatingDB OrElse m_InitDb Then

            ' Controls belong to the UI thread, so their values are copied into locals for the
            ' background lambda.
            Dim instance = txtServerName.Text
            Dim dbName = txtDbName.Text
            Dim dbPath = txtDBPath.Text
            Dim failServer = txtFailServerName.Text

            ' The busy message set above is already showing; the worker's failures are reported by
            ' CreateDBWorker itself and appear here only through m_BusyCancelRequested.
            Await Task.Run(Sub() CreateDBWorker(instance, dbName, dbPath, failServer))
         End If
         ' Runs for all three modes; in plain open mode it is the only step, with no busy period.
         UpdateConfigRecord()
      Catch ex As Exception
         SyncSQLDB.g_WPFThemes.DebugNotify(ex, Me, "", "")
      Finally
         cSPI.MELRADEXExit(Whence)
      End Try          'Catch excep
   End Sub
End Class
