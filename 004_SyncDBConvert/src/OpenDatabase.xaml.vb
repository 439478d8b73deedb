' A WPF dialog that collects where a database lives, either a Jet .mdb file path or a SQL Server
' name, optional failover partner and database name, plus an optional SQL account and password.
' EnableControls is the hub: the radio buttons, every watched text box and Browse all call it to
' show or hide the Jet and SQL inputs and to enable Continue only when the required fields are
' filled. Continue_Click validates the inputs and then takes one of two paths. In SelectType mode
' it copies the choices into the private m_ fields and closes. Otherwise it pushes server, path
' and credentials into Globals.cAdoNet and sets Globals.UserMethod. OpenExistingDB is the public
' entry point that presets the form and shows it modally.
Imports System.Windows
Imports LandaRia
Imports GalbeTec

Partial Public Class OpenDatabase

    Private Const ModuleName As String = "OpenDatabase"


#Region "Public Interface"
    ''' <summary>
    ''' Mode of the dialog; it decides both which controls EnableControls shows and whether Continue
    ''' only records choices or also writes connection info to Globals.cAdoNet.
    ''' </summary>
    Private m_DBOpenType As OpenType = OpenType.OpenExisting
    ''' <summary>
    ''' Only set in SelectType mode, to "Jet" or "SQL"; every choice field is reset to empty by
    ''' Cancel.
    ''' </summary>
    Private m_DBFormat As String
    Private m_DBSQLName As String
    Private m_DBSQLServer As String
    Private m_DBSQLFailServer As String
    Private m_DBFilePath As String
    ''' <summary>
    ''' Hold the SQL account and password only after they have gone through SPICrypto translation,
    ''' never as typed, once both are non-empty.
    ''' </summary>
    Private m_Register1 As String
    Private m_Register2 As String


#Region "Events"


    ''' <summary>
    ''' Clears the dialog's choices and also blanks the shared connection settings, so a cancelled
    ''' dialog leaves no Jet path or SQL names behind for later code.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        m_DBFormat = ""
        m_DBSQLName = ""
        m_DBSQLServer = ""
        m_DBSQLFailServer = ""
        m_DBFilePath = ""
        m_Register1 = ""
        m_Register2 = ""

        ' cAdoNet may not exist yet when the dialog is cancelled, so the reset is skipped in that
        ' case.
        If Globals.cAdoNet IsNot Nothing Then
            Globals.cAdoNet.JetPath = String.Empty
            Globals.cAdoNet.SQLDBName = String.Empty
            Globals.cAdoNet.SQLFailoverPartner = String.Empty
        End If

        DialogResult = False
    End Sub

    ''' <summary>
    ''' Validates, then either records the choice (SelectType) or applies it globally; any early
    ''' Exit Sub leaves the dialog open with focus on the field to correct, and DialogResult = True
    ''' is what closes it.
    ''' </summary>
    Private Sub Continue_Click(sender As Object, e As RoutedEventArgs)
        Dim Index As Integer
        Try
            ' The Index returned here is paired with MELRADEXExit in Finally, so the trace is
            ' closed on every exit path, including the early returns.
            Index = SPICommonSource.cSPI.MELRADEXEnter("OpenDatabase.Continue_Click", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            txtDbPath.Text = txtDbPath.Text.Trim
            ' The path is trimmed and converted through SPI_UNCPath before validation, so the
            ' checks below run on the converted form the caller will get.
            txtDbPath.Text = DirectCast(Globals.g_cSPIW.SPI_UNCPath(txtDbPath.Text), String)
            txtAccount.Text = txtAccount.Text.Trim
            txtPassword.Password = txtPassword.Password.Trim
            txtPassword2.Password = txtPassword2.Password.Trim

            If rbExistingAccess.IsChecked Then
                ' A full path must be UNC or drive-qualified: "\\srv\share\a.mdb" and
                ' "C:\data\a.mdb" pass (second character ":"), while "data\a.mdb" is rejected; the
                ' extension check is case-insensitive, so "A.MDB" passes.
                If Len(txtDbPath.Text) = 0 Then
                    Call Globals.g_WPFThemes.DisplayAlert("You must specify a full path and file name for your database. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Call txtDbPath.Focus()
                    Exit Sub
                ElseIf Not txtDbPath.Text.StartsWith("\\") _
                AndAlso Mid(txtDbPath.Text, 2, 1) <> ":" Then
                    Call Globals.g_WPFThemes.DisplayAlert("You must specify a full path and file name for your database. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Call txtDbPath.Focus()
                    Exit Sub
                ElseIf Not txtDbPath.Text.ToLower.EndsWith(".mdb") Then
                    Call Globals.g_WPFThemes.DisplayAlert("Your Jet database must use a file extension of '.mdb'. ", Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Call txtDbPath.Focus()
                    Exit Sub
                ElseIf m_DBOpenType = OpenType.SelectType Then
                    m_DBFormat = "Jet"
                    m_DBFilePath = txtDbPath.Text.Trim
                    m_DBFilePath = DirectCast(Globals.g_cSPIW.SPI_UNCPath(m_DBFilePath), String)
                    m_DBSQLServer = ""
                    m_DBSQLFailServer = ""
                    m_DBSQLName = ""
                    m_Register1 = ""
                    m_Register2 = ""
                    DialogResult = True
                    Exit Sub
                End If
            Else
                ' A password is required, and must match its confirmation, only when an account is
                ' typed; an empty account passes with no credentials.
                If Len(txtAccount.Text) > 0 Then
                    If Len(txtPassword.Password) = 0 Then
                        Call Globals.g_WPFThemes.DisplayAlert("You must apply a password if you specify a SQL Server account. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        txtPassword.Focus()
                        Exit Sub
                    ElseIf txtPassword.Password <> txtPassword2.Password Then
                        Call Globals.g_WPFThemes.DisplayAlert("Your SQL Server passwords do not match. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        txtPassword.Focus()
                        Exit Sub
                    End If
                End If
                ' SelectType mode stores the SQL choice locally and returns without touching
                ' Globals.cAdoNet.
                If m_DBOpenType = OpenType.SelectType Then
                    m_DBFormat = "SQL"
                    m_DBSQLName = txtDbName.Text.Trim
                    m_DBSQLServer = txtServerName.Text.Trim
                    m_DBSQLFailServer = txtFailServerName.Text.Trim
                    m_DBFilePath = DirectCast(Globals.g_cSPIW.SPI_UNCPath(txtDbPath.Text.Trim), String)
                    m_Register1 = txtAccount.Text.Trim
                    m_Register2 = txtPassword.Password.Trim

                    ' Credentials are translated only when both are present, inside an SPILicense
                    ' scope created from cSPI and disposed by Using; if either is empty, both are
                    ' kept as entered.
                    If Len(m_Register1) > 0 _
                    AndAlso Len(m_Register2) > 0 Then
                        Using New SPILicenseLib.SPILicense(SPICommonSource.cSPI)
                            m_Register1 = DirectCast(SPILicenseLib.SPICrypto.Symmetric.TranslateTo(m_Register1, SPILicenseLib.SPICrypto.TranslateDirection.Decrypt), String)
                            m_Register2 = DirectCast(SPILicenseLib.SPICrypto.Symmetric.TranslateTo(m_Register2, SPILicenseLib.SPICrypto.TranslateDirection.Encrypt), String)
                        End Using
                    End If
                    DialogResult = True
                    Exit Sub
                End If
            End If

            ' Non-SelectType path: the same translation is applied to local copies that are then
            ' handed to cAdoNet.
            Dim strReg1 = txtAccount.Text.Trim
            Dim strReg2 = txtPassword.Password.Trim

            If Len(strReg1) > 0 _
            AndAlso Len(strReg2) > 0 Then
                Using New SPILicenseLib.SPILicense(SPICommonSource.cSPI)
                    strReg1 = DirectCast(SPILicenseLib.SPICrypto.Symmetric.TranslateTo(strReg1, SPILicenseLib.SPICrypto.TranslateDirection.Decrypt), String)
                    strReg2 = DirectCast(SPILicenseLib.SPICrypto.Symmetric.TranslateTo(strReg2, SPILicenseLib.SPICrypto.TranslateDirection.Encrypt), String)
                End Using
            End If

            ' A failover partner equal to the main server, compared case-insensitively, is
            ' dropped: "SQL1" vs "sql1 " clears the failover box before it is saved.
            If txtServerName.Text.Trim.Equals(txtFailServerName.Text.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                m_DBSQLFailServer = ""
                txtFailServerName.Text = ""
            End If
            Globals.cAdoNet.Register1 = strReg1
            Globals.cAdoNet.Register2 = strReg2
            ' Saves the failover, path, server and database name from the text boxes; any
            ' SqlException raised from here on is handled by the Catch below.
            Call Globals.cAdoNet.SaveConnectionInfo("", txtFailServerName.Text.Trim _
                                                    , txtDbPath.Text _
                                                    , txtServerName.Text.Trim _
                                                    , txtDbName.Text.Trim)

            ' The Jet choice clears the SQL names that SaveConnectionInfo may have just stored;
            ' only these two radio buttons set UserMethod.
            If rbExistingAccess.IsChecked Then
                Globals.cAdoNet.SQLDBName = ""
                Globals.cAdoNet.SQLFailoverPartner = ""
                Globals.UserMethod = Globals.DatabaseMethod.OpenExistingJet

            ElseIf rbExistingSQL.IsChecked Then
                Globals.UserMethod = Globals.DatabaseMethod.OpenExistingSQL

            End If

            DialogResult = True
        Catch SQLEx As SqlClient.SqlException
            ' A "Login failed" message is wrapped with advice about enabling SQL logins, but only
            ' when an account was typed; other SQL errors and exceptions are reported as is, and
            ' the dialog stays open.
            If Len(txtAccount.Text.Trim) > 0 _
            AndAlso SQLEx.Message.Contains("Login failed") Then
                Dim ex As New MELRADEXException(SPICommonSource.cSPI, SQLEx, 0 _
                                           , "Your SQL account login was rejected. Make sure your have enabled SQL account logins on your database server. " _
                                           , LandaRia.MELRADEXBase.EventSeverity.Catastrophe _
                                           , (LandaRia.MELRADEXBase.EventCategory.DevWarning Or LandaRia.MELRADEXBase.EventCategory.SecurityAccessDenied) _
                                           , "")
                Call Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
            Else
                Call Globals.g_WPFThemes.DebugNotify(SQLEx, Me, "", "")
            End If
        Catch ex As Exception
            Call Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(Index)
        End Try
    End Sub

    ''' <summary>
    ''' Browse opens the file picker only in OpenExisting mode; in CreateNewDB and SelectType it
    ''' just refreshes the controls.
    ''' </summary>
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Select Case m_DBOpenType
            Case OpenType.CreateNewDB, OpenType.SelectType
            Case Else
                Call NewDBPathExisting()
        End Select
        Call EnableControls()
    End Sub

    ''' <summary>
    ''' Called from many event handlers and from itself indirectly, because it rewrites
    ''' txtDbPath.Text and that raises TextChanged.
    ''' </summary>
    Private Sub EnableControls()
        ' Static re-entry flag, shared by every call: the nested call raised by changing the path
        ' text returns at once instead of recursing.
        Static inEnableControls As Boolean
        Try
            If inEnableControls Then Exit Sub
            inEnableControls = True

            If rbExistingAccess.IsChecked Then ' Jet RadioButton
                '   title and visibility
                lblDBPath.Content = "Jet Database Path and File Name (*.mdb)"
                txtDbPath.IsEnabled = True
                cmdBrowse.IsEnabled = True
                cmdBrowse.Visibility = Visibility.Visible
                txtDbPath.Visibility = Visibility.Visible
                lblDBPath.Visibility = Visibility.Visible
                txtServerName.IsEnabled = False
                txtFailServerName.IsEnabled = False
                txtDbName.IsEnabled = False
                panelSQL.Visibility = Visibility.Collapsed
                ' Switching to Jet swaps a trailing ".mdf" for ".mdb", lower-casing the whole
                ' path: "D:\Data\Sync.MDF" becomes "d:\data\sync.mdb".
                If txtDbPath.Text.EndsWith(".mdf", StringComparison.CurrentCultureIgnoreCase) Then
                    txtDbPath.Text = txtDbPath.Text.ToLower.Replace(".mdf", ".mdb")
                End If
                If String.IsNullOrEmpty(txtDbPath.Text) Then
                    cmdContinue.IsEnabled = False
                Else
                    cmdContinue.IsEnabled = True
                End If
            ElseIf rbExistingSQL.IsChecked Then ' SQL RadioButton
                ' In CreateNewDB and SelectType modes the SQL file path is shown and required; in
                ' OpenExisting mode it is hidden and only the server and database name are needed
                ' to enable Continue.
                lblDBPath.Content = "SQL Server Database Path and File Name (*.mdf) (as seen by SQL Server)"
                '   title and visibility
                If m_DBOpenType = OpenType.CreateNewDB _
                OrElse m_DBOpenType = OpenType.SelectType Then
                    '   select new db path during open new data task workflow
                    txtDbPath.IsEnabled = True
                    cmdBrowse.IsEnabled = True
                    cmdBrowse.Visibility = Visibility.Visible
                    txtDbPath.Visibility = Visibility.Visible
                    lblDBPath.Visibility = Visibility.Visible
                    If String.IsNullOrEmpty(txtDbPath.Text) _
                    OrElse String.IsNullOrEmpty(txtServerName.Text) _
                    OrElse String.IsNullOrEmpty(txtDbName.Text) Then
                        cmdContinue.IsEnabled = False
                    Else
                        cmdContinue.IsEnabled = True
                    End If
                Else
                    '   select existing db during open existing db workflow
                    txtDbPath.IsEnabled = False
                    cmdBrowse.IsEnabled = False
                    cmdBrowse.Visibility = Visibility.Collapsed
                    txtDbPath.Visibility = Visibility.Collapsed
                    lblDBPath.Visibility = Visibility.Collapsed
                    If String.IsNullOrEmpty(txtServerName.Text) _
                    OrElse String.IsNullOrEmpty(txtDbName.Text) Then
                        cmdContinue.IsEnabled = False
                    Else
                        cmdContinue.IsEnabled = True
                    End If
                End If
                txtServerName.IsEnabled = True
                txtFailServerName.IsEnabled = True
                txtDbName.IsEnabled = True
                panelSQL.Visibility = Visibility.Visible
                ' Mirror of the Jet case: a trailing ".mdb" becomes ".mdf" when SQL is chosen.
                If txtDbPath.Text.EndsWith(".mdb", StringComparison.CurrentCultureIgnoreCase) Then
                    txtDbPath.Text = txtDbPath.Text.ToLower.Replace(".mdb", ".mdf")
                End If
            End If

            lblDBPath.IsEnabled = txtDbPath.IsEnabled
            lblServerName.IsEnabled = txtServerName.IsEnabled
            ' The failover label follows txtServerName rather than txtFailServerName; both are
            ' enabled and disabled together above.
            lblFailServerName.IsEnabled = txtServerName.IsEnabled
            lblDbName.IsEnabled = txtDbName.IsEnabled

            inEnableControls = False
        Catch ex As Exception
            Call Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a file picker seeded from the current path; the text box changes only if the user
    ''' confirms a file.
    ''' </summary>
    Private Sub NewDBPathExisting()
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            dlg.Title = "Locate Database"
            txtDbPath.Text = txtDbPath.Text.Trim
            ' An empty path starts in the shared data folder; a path ending in "\" gets
            ' ProductName & ".mdb" appended so the picker has a file name to offer.
            If Len(txtDbPath.Text) = 0 Then
                txtDbPath.Text = SPICommonSource.cSPI.SharedDataFolderForProductVersion
            End If
            txtDbPath.Text = DirectCast(Globals.g_cSPIW.SPI_UNCPath(txtDbPath.Text), String)
            If txtDbPath.Text.EndsWith("\") Then
                txtDbPath.Text = txtDbPath.Text & SPICommonSource.cSPI.ProductName & ".mdb"
            End If
            ' The seed path is split into folder and file name, because the dialog takes them
            ' separately.
            dlg.InitialDirectory = SPICommonSource.cSPI.MELRADEX_GetDirFromPath(txtDbPath.Text, True)
            dlg.FileName = SPICommonSource.cSPI.MELRADEX_GetFileFromPath(txtDbPath.Text)
            If rbExistingAccess.IsChecked Then
                dlg.DefaultExt = ".mdb"
                dlg.Filter = "Jet/Access Database (*.mdb)|*.mdb|All Files (*.*)|*.*"
            Else
                dlg.DefaultExt = ".mdf"
                dlg.Filter = "SQL Server Database (*.mdf)|*.mdf|All Files (*.*)|*.*"
            End If
            dlg.FilterIndex = 0
            ' Only existing files can be picked, which fits this method's use for opening an
            ' existing database.
            dlg.CheckFileExists = True
            dlg.CheckPathExists = True

            ' ShowDialog returns a nullable Boolean; GetValueOrDefault treats a null result as
            ' cancel.
            If dlg.ShowDialog(Me).GetValueOrDefault() Then
                txtDbPath.Text = dlg.FileName
                txtDbPath.Text = DirectCast(Globals.g_cSPIW.SPI_UNCPath(txtDbPath.Text), String)
            End If
            dlg = Nothing
        Catch ex As Exception
            Call Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Presets the dialog for opening an existing database in SQL mode, with "SureSync" as the
    ''' database name, and shows it modally; the result is True only when Continue closed it, and
    ''' False on cancel or on any exception.
    ''' </summary>
    Public Function OpenExistingDB() As Boolean
        Dim Index As Integer
        Dim boolResult As Boolean

        Try
            Index = SPICommonSource.cSPI.MELRADEXEnter("OpenDatabase.OpenExistingDB", LandaRia.MELRADEXBase.EnterExitTraceLevels.Normal)
            Title = "Open an Exiting SureSync Database"
            ' The mode is set before EnableControls, because setting rbExistingSQL raises Checked,
            ' which runs EnableControls with whatever mode is current.
            m_DBOpenType = OpenType.OpenExisting
            txtDbPath.Text = ""
            txtDbName.Text = "SureSync"
            rbExistingSQL.IsChecked = True
            Call EnableControls()
            If ShowDialog().GetValueOrDefault() Then boolResult = True
        Catch ex As Exception
            Call Globals.g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            Call SPICommonSource.cSPI.MELRADEXExit(Index)
        End Try
        Return boolResult
    End Function

    Private Sub CmdHelp_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Globals.DisplayHelpTopic("1")
    End Sub

#End Region
    ''' <summary>
    ''' Numbering starts at 1, so the field's initializer, not the enum default 0, gives
    ''' OpenExisting.
    ''' </summary>
    Private Enum OpenType
        CreateNewDB = 1
        OpenExisting = 2
        SelectType = 3
    End Enum

    ''' <summary>
    ''' Theming runs after InitializeComponent, because it needs the window and panelOptions already
    ''' built.
    ''' </summary>
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Globals.g_WPFThemes.SetWindowToTheme(Me)
        Globals.g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
    End Sub

    Private Sub JetButton_Checked(sender As Object, e As RoutedEventArgs)
        EnableControls()
    End Sub

    Private Sub SqlButton_Checked(sender As Object, e As RoutedEventArgs)
        EnableControls()
    End Sub

    ''' <summary>
    ''' One handler for all five text boxes; the account box is included although EnableControls
    ''' does not read it.
    ''' </summary>
    Private Sub txtServerName_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtDbPath.TextChanged, txtServerName.TextChanged, txtFailServerName.TextChanged, txtDbName.TextChanged, txtAccount.TextChanged
        EnableControls()
    End Sub

    ''' <summary>
    ''' On every resize the window is passed to WPFScreen.FitOntoScreen with the new size.
    ''' </summary>
    Private Sub OpenDatabase_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

#End Region

End Class
