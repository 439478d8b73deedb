' Runs a modal WPF dialog that lets the user pick a license file, checks it, backs up the stored
' license rows and then passes the file text to the caller's SyncLicense object.
' DisplayLicenseImport stores that object and blocks in ShowDialog. The import button starts a
' BackgroundWorker whose DoWork reads and checks the file, writes the "PL-1" and "TL-1" backups,
' and calls GetLicenses. RunWorkerCompleted then either sets DialogResult, which closes the
' window, or leaves it open for another try. m_LicMsgs is shared between the worker and
' DisplayLicenseImport, which hands it back to the caller. Option Strict Off lets the Object-typed
' e.Argument and e.Result be used directly as String and Boolean.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports SPICommonServices.WPF
Imports LandaRia.MELRADEXException
Imports LandaRia.MELRADEXBase
Imports SyncCommonLib.SyncCommonServices
Imports SyncCommonLib.SyncCommonServices.SyncCommon
Imports SyncSQLDBLib
Imports System.ComponentModel
Imports ZendaTec
Imports GalbeTec
Imports SPILicenseLib
Imports WelreRix
Imports SyncLicenseLib.SyncLicense

Public Class ImportLicenseForm : Inherits Window

    Private Const ModuleName As String = "ImportLicenseForm"

    '=============================================================================================================================
    '     Class level globals
    '=============================================================================================================================
    '
    Private m_LicMsgs As String
    ''' <summary>
    ''' Set by DisplayLicenseImport before the dialog is shown; the worker calls GetLicenses on it,
    ''' so the form cannot import until this has been assigned.
    ''' </summary>
    Private m_cSyncLicense As SyncLicense

    '=============================================================================================================================
    '     This method is called from the LicenseApp to display the import license selection form.
    '=============================================================================================================================
    Public Sub DisplayLicenseImport(ParentForm As Window, clsSyncLicense As SyncLicense, ByRef LicMsgs As String)
        ' Must be stored before ShowDialog, because the import worker runs while ShowDialog is
        ' still blocking.
        m_cSyncLicense = clsSyncLicense
        Owner = ParentForm
        ShowDialog()

        ' Runs only after the dialog has closed, so the caller gets whatever the last worker run
        ' left in m_LicMsgs.
        LicMsgs = m_LicMsgs
    End Sub

    '=============================================================================================================================
    '     Cancel button.
    '=============================================================================================================================
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult closes the modal window and lets ShowDialog in DisplayLicenseImport
        ' return.
        DialogResult = False
    End Sub

    '=============================================================================================================================
    '     Browse for a license file.
    '=============================================================================================================================
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlgOpenFile As New OpenFileDialog

            dlgOpenFile.Title = SPI_Msg(4161)
            ' The trimmed text is written back so the directory and file name taken from it below
            ' have no stray spaces.
            txtPath.Text = Trim(txtPath.Text)
            ' When a path is already entered, the dialog opens in its folder with its file name
            ' filled in.
            If Len(txtPath.Text) > 0 Then
                dlgOpenFile.InitialDirectory = cSPI.MELRADEX_GetDirFromPath(txtPath.Text, True)
                dlgOpenFile.FileName = cSPI.MELRADEX_GetFileFromPath(txtPath.Text)
            End If
            dlgOpenFile.DefaultExt = ".lic"
            dlgOpenFile.Filter = "License Files (*.lic)|*.lic|All Files (*.*)|*.*"
            dlgOpenFile.FilterIndex = 0
            dlgOpenFile.CheckFileExists = True
            dlgOpenFile.CheckPathExists = True

            ' ShowDialog returns a nullable Boolean; only an OK choice copies the path, and
            ' cancelling leaves the text box unchanged.
            If dlgOpenFile.ShowDialog(Me) Then
                txtPath.Text = dlgOpenFile.FileName
            End If

            dlgOpenFile = Nothing
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try
    End Sub

    '=============================================================================================================================
    '     Import license.
    '=============================================================================================================================
    Private Sub ImportLicense_Click(sender As Object, e As RoutedEventArgs)
        Dim PerfLogId As Integer

        Try
            PerfLogId = cSPI.MELRADEXEnter(ModuleName & ".ImportLicense_Click")

            ' An empty box and a path that does not exist are both reported here, and the import
            ' stops before the worker is created. The existence test uses the text as typed, while
            ' the worker receives the trimmed path.
            If Len(txtPath.Text) = 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4162), Me)
                txtPath.Focus()
                Exit Sub
            ElseIf Not System.IO.File.Exists(txtPath.Text) Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4163), Me)
                txtPath.SelectAll()
                txtPath.Focus()
                Exit Sub
            End If

            ' The busy indicator stays on until RunWorkerCompleted clears it. Each click makes a
            ' new worker, and assigning it to the WithEvents field attaches the Handles methods
            ' below.
            BusyIndicator.IsBusy = True
            m_ImportBackgroundTask = New BackgroundWorker()
            m_ImportBackgroundTask.RunWorkerAsync(Trim(txtPath.Text))
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Finally also runs on the early Exit Sub paths, so each MELRADEXEnter is matched by
            ' an exit.
            cSPI.MELRADEXExit(PerfLogId)
        End Try
    End Sub

    '=============================================================================================================================
    '     License import backgroundworker.
    '=============================================================================================================================
    Private WithEvents m_ImportBackgroundTask As BackgroundWorker

    Private Sub ImportBackgroundTask_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_ImportBackgroundTask.DoWork
        Dim LicPath As String = e.Argument
        Dim PerfLogId As Integer

        Try
            PerfLogId = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

            ' Cleared first so text from an earlier attempt does not reach the checks below or the
            ' caller.
            m_LicMsgs = ""

            '-------------------------------------------------------------------------------------------------------------------------
            '     Make sure the file is a license file.
            '-------------------------------------------------------------------------------------------------------------------------
            Dim FileContent As String

            ' The default read detects a byte order mark. If the text still does not start with
            ' "<?", the file is read again as UTF-16 little-endian, which covers such a file saved
            ' without a mark.
            FileContent = System.IO.File.ReadAllText(LicPath)
            If Not FileContent.StartsWith("<?") Then
                FileContent = System.IO.File.ReadAllText(LicPath, New System.Text.UnicodeEncoding)
            End If

            ' Neither read produced an XML-style start, so the file is rejected as not a license
            ' file.
            If Not FileContent.StartsWith("<?") Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4171), Me)
                e.Result = False
                Exit Sub
            End If

            '-------------------------------------------------------------------------------------------------------------------------
            '     Check the license file to make sure it is for SureSync.
            '-------------------------------------------------------------------------------------------------------------------------
            Try
                Dim cLicense As New SPILicense(cSPI)
                cLicense.LoadLicenseString(FileContent, False)

                ' Further checks run only when the license grants zero servers and zero
                ' workstations for the running product. For any of the sync or backup categories,
                ' a license that grants sync seats of another kind is still accepted. For example,
                ' a FileSync install with a license for 2 DirSync servers sums to 2 in the next
                ' test, so no message is built and the import goes on.
                If cLicense.LicenseSummary(cSPI.MELRADEX_ProductId).Servers = 0 AndAlso cLicense.LicenseSummary(cSPI.MELRADEX_ProductId).Workstations = 0 Then
                    If cSPI.ProductCategory = ProductCategories.ProductCategoryFileSync OrElse
                            cSPI.ProductCategory = ProductCategories.ProductCategoryDirSync OrElse
                            cSPI.ProductCategory = ProductCategories.ProductCategoryDBSync OrElse
                            cSPI.ProductCategory = ProductCategories.ProductCategoryFileBackup Then        'any of the syncs
                        ' Adds the server and workstation counts of all three sync products; only
                        ' a total of zero rejects the license.
                        If cLicense.LicenseSummary(ProductIds.ProDirSyncId).Servers +
                                    cLicense.LicenseSummary(ProductIds.ProDirSyncId).Workstations +
                                    cLicense.LicenseSummary(ProductIds.ProFileSyncId).Servers +
                                    cLicense.LicenseSummary(ProductIds.ProFileSyncId).Workstations +
                                    cLicense.LicenseSummary(ProductIds.ProDBSyncId).Servers +
                                    cLicense.LicenseSummary(ProductIds.ProDBSyncId).Workstations = 0 Then
                            ' The message names the running product. When the license's primary
                            ' product is not ProductBaseId, a second part names that product, and
                            ' 6443 follows after a blank line.
                            m_LicMsgs = String.Format(SPI_Msg(6441), cSPI.MELRADEX_ProductNameAndVersionFromId(cSPI.MELRADEX_ProductId))

                            If cLicense.PrimaryProductId <> ProductIds.ProductBaseId Then
                                m_LicMsgs &= String.Format(SPI_Msg(6442), cSPI.MELRADEX_ProductNameAndVersionFromId(cLicense.PrimaryProductId))
                            End If

                            m_LicMsgs &= vbCrLf & vbCrLf & SPI_Msg(6443)
                        End If
                    Else
                        ' For categories outside the sync group, a zero count for the running
                        ' product alone is enough to reject the license.
                        m_LicMsgs = String.Format(SPI_Msg(6441), cSPI.MELRADEX_ProductNameAndVersionFromId(cSPI.MELRADEX_ProductId))

                        If cLicense.PrimaryProductId <> ProductIds.ProductBaseId Then
                            m_LicMsgs &= String.Format(SPI_Msg(6442), cSPI.MELRADEX_ProductNameAndVersionFromId(cLicense.PrimaryProductId))
                        End If

                        m_LicMsgs &= vbCrLf & vbCrLf & SPI_Msg(6443)
                    End If
                End If
            Catch ex As Exception
                ' A license that fails to load or summarise is handled like a rejected one: the
                ' text becomes a message and the check below stops the import.
                m_LicMsgs = SPI_Msg(6444) & vbCrLf & MELRADEX_ExceptionMessage(ex)
            End Try

            ' Any message stops the import here, before the database is touched, and leaves the
            ' dialog open.
            If Len(m_LicMsgs) > 0 Then
                g_WPFThemes.DisplayAlert(m_LicMsgs)
                e.Result = False
                Exit Sub
            End If

            '-------------------------------------------------------------------------------------------------------------------------
            '     Update the licenses table with the license file.
            '-------------------------------------------------------------------------------------------------------------------------
            Using Context As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                'Backup the currently registered SureSync license to the DB
                Dim curLicRow = EntityHelper.ExecuteLinqQuery(Function() (Context.Licenses.Where(Function(l) l.Serial = "PL").FirstOrDefault), "CurLicRow")
                ' Copies the current "PL" row into "PL-1", creating that row with Serial "PL" &
                ' "-1" if it does not exist yet. A missing "PL" row throws on the Flags access,
                ' and the outer Catch ends the run before SaveChanges, so no backup is written.
                Dim backupLicRow = EntityHelper.ExecuteLinqQuery(Function() (Context.Licenses.Where(Function(l) l.Serial = "PL-1").FirstOrDefault), "BackupLicRow")
                If (backupLicRow Is Nothing) Then
                    backupLicRow = New SyncSQLDBLib.License()
                    backupLicRow.Flags = curLicRow.Flags
                    backupLicRow.AlterDate = DateTime.UtcNow
                    backupLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                    backupLicRow.License1 = curLicRow.License1
                    backupLicRow.Serial = curLicRow.Serial & "-1"
                    Context.Licenses.Add(backupLicRow)
                Else
                    backupLicRow.Flags = curLicRow.Flags
                    backupLicRow.AlterDate = DateTime.UtcNow
                    backupLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                    backupLicRow.License1 = curLicRow.License1
                End If

                ' Repeats the same backup for the temporary license row, "TL" into "TL-1".
                Dim curTempLicRow = EntityHelper.ExecuteLinqQuery(Function() (Context.Licenses.Where(Function(l) l.Serial =
                                                                               "TL").FirstOrDefault), "CurTempLicRow")
                Dim backupTempLicRow = EntityHelper.ExecuteLinqQuery(Function() (Context.Licenses.Where(Function(l) l.Serial =
                                                                               "TL-1").FirstOrDefault), "BackupTempLicRow")
                If (backupTempLicRow Is Nothing) Then
                    backupTempLicRow = New SyncSQLDBLib.License()
                    backupTempLicRow.Flags = curTempLicRow.Flags
                    backupTempLicRow.AlterDate = DateTime.UtcNow
                    backupTempLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                    backupTempLicRow.License1 = curTempLicRow.License1
                    backupTempLicRow.Serial = curTempLicRow.Serial & "-1"
                    Context.Licenses.Add(backupTempLicRow)
                Else
                    backupTempLicRow.Flags = curTempLicRow.Flags
                    backupTempLicRow.AlterDate = DateTime.UtcNow
                    backupTempLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                    backupTempLicRow.License1 = curTempLicRow.License1
                End If

                ' Both backups are saved together and before GetLicenses runs, so they hold the
                ' values from before this import.
                cSyncDBAccess.SaveChanges(Context)

                ' m_LicMsgs is empty at this point and is tested afterwards to choose which
                ' confirmation to show.
                m_cSyncLicense.GetLicenses(False, False, True, Nothing, FileContent, m_LicMsgs, False)

                ' Both branches report success: messages from GetLicenses are shown through format
                ' 5350, but the import still counts as done and the dialog closes.
                If String.IsNullOrEmpty(m_LicMsgs) Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4164), Me)
                    e.Result = True
                Else
                    g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(5350), m_LicMsgs), Me)
                    e.Result = True
                End If
            End Using
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
            ' False keeps the dialog open with the path selected so the user can try again.
            e.Result = False
        Finally
            cSPI.MELRADEXExit(PerfLogId)
        End Try
    End Sub

    ''' <summary>
    ''' Raised on the thread that started the worker, so the form's controls can be updated here.
    ''' </summary>
    Private Sub ImportBackgroundTask_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_ImportBackgroundTask.RunWorkerCompleted
        BusyIndicator.IsBusy = False

        ' Error is tested first because reading e.Result when the worker ended with an unhandled
        ' exception raises that exception again.
        If e.Error IsNot Nothing Then
            DialogResult = False
        ElseIf e.Result Then
            ' A successful import closes the dialog and asks the local service item to refresh its
            ' status.
            DialogResult = True
            ServiceSet.LocalServiceItem.StatusGetServiceStatus(StatusServiceStatus.Status_Flags.refreshNone)
        Else
            ' A failed or rejected import leaves the path selected and focused so it can be
            ' edited.
            txtPath.SelectAll()
            txtPath.Focus()
        End If
    End Sub

    '=============================================================================================================================
    '     Window event handlers.
    '=============================================================================================================================
    Private Sub ImportLicenseForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Applies the shared WPF theme to the window and its main panel once the controls exist.
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelPage)
    End Sub

    '=============================================================================================================================
    '     Command binding event handlers.
    '=============================================================================================================================
    Private Sub CmdHelp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("305")
    End Sub

    '=============================================================================================================================
    '     Size changed event handlers.
    '=============================================================================================================================
    Private Sub ImportLicenseForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Called on every resize so the window stays within the visible screen area.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub
End Class
