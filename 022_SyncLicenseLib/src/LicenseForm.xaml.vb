' Shows a modal window that lists, for each product, licensed, trial and used server and
' workstation counts, remaining bytes and expiration dates, all taken from a SyncLicense object,
' and builds alert text for overuse and coming expiry. DisplayLicenses keeps the SyncLicense in
' m_cSyncLicense, fills the window through LoadLicenseDisplay and then blocks in ShowDialog. The
' import and activation buttons open child dialogs and then call LoadLicenseDisplay again with
' refresh on, so the same object re-reads its licenses. m_Licenses is the source of the grid's
' collection view, so each load clears and refills it. Double-clicking a grid row shows the
' machine list for that row's product.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports SPICommonSource.SPITypeDefinitions
Imports LandaRia
Imports LandaRia.MELRADEXBase
Imports SPILicenseLib.SPILicense
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data
Imports System.Windows.Automation
Imports System.IO
Imports GalbeTec

Public Class LicenseForm

    Private Const ModuleName As String = "LicenseForm"

    ''' <summary>
    ''' Declared WithEvents so that GettingServerInfo can be handled here. It is set only in
    ''' DisplayLicenses, so that method must run before LoadLicenseDisplay or any button handler
    ''' uses it.
    ''' </summary>
    Private WithEvents m_cSyncLicense As SyncLicense ' License Information
    ''' <summary>
    ''' Rows bound to the grid. Being observable, adds and clears show up in the grid without
    ''' rebinding.
    ''' </summary>
    Private m_Licenses As New ObservableCollection(Of LicenseItem)

    Public Sub New()
        InitializeComponent()
        ' Binds the XAML collection view to m_Licenses once. Later loads change only the
        ' collection's contents, never the binding.
        DirectCast(Me.Resources("LicenseView"), CollectionViewSource).Source = m_Licenses
    End Sub

    ''' <summary>
    ''' Entry point for callers. LicMsg is shown at the top of the message area on the first load.
    ''' </summary>
    Public Sub DisplayLicenses(ByVal clsSyncLicense As SyncLicense,
                                   ByVal LicMsg As String, ByVal ParentForm As Window)
        Dim Lvl As Integer

        Try
            ' The level returned here is handed back to MELRADEXExit after the dialog closes. The
            ' Catch swallows the exception, so the exit call still runs when something fails.
            Lvl = cSPI.MELRADEXEnter(ModuleName & ".DisplayLicenses")
            m_cSyncLicense = clsSyncLicense

            Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,,/SyncLicenseLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))

            LoadLicenseDisplay(LicMsg, False)
            ' Blocks until the user closes the window. Reloads started by buttons happen while
            ' this call is still waiting.
            Me.ShowDialog()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

        cSPI.MELRADEXExit(Lvl)

    End Sub

    ''' <summary>
    ''' Rebuilds the labels, grid rows, message text and activation totals from m_cSyncLicense. With
    ''' RefreshLicenses True it first calls GetLicenses and passes LicMsg along. An exception goes
    ''' to DebugNotify and can leave the display only partly filled.
    ''' </summary>
    Private Sub LoadLicenseDisplay(ByVal LicMsg As String, ByVal RefreshLicenses As Boolean)

        Dim Lvl As Integer

        Try
            Lvl = cSPI.MELRADEXEnter(ModuleName & ".LoadLicenseDisplay")
            Dim StringProductName As String = ""

            If RefreshLicenses Then
                'Get the latest
                m_cSyncLicense.GetLicenses(True, False, True, Nothing, "", LicMsg, False)
            End If

            ' Show License Info
            txtLicensedCompany.Content = $"Organization: {m_cSyncLicense.LicensedCompany}"
            txtLicenseGroup.Content = $"License Group: {m_cSyncLicense.cSPILicense.LicensedGroupName}"
            txtOrgId.Content = $"Id: {m_cSyncLicense.LicensedOrgId}"

            ' Update the other fields
            Dim clsLicense As SPI_LicenseSummary
            Dim ThisLicense As LicenseItem
            Dim Expire As Long
            Dim strAlert As String = ""


            ' Cleared before the rebuild so that a refresh after import or activation does not add
            ' duplicate rows.
            m_Licenses.Clear()

            Dim lstProductsAllowingActivation As List(Of ProductIds) = m_cSyncLicense.cSPILicense.ProductsAllowingActivation
            If lstProductsAllowingActivation.Contains(ProductIds.SureSync) Then
                ' If this is true, then there is a bug.  
                ' BE registers the number of licenses it is using as 0.  However, Windows
                ' SureSync (50) registers the licensed number.  So, zero out these values
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncDTCloud).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncPremium).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncDTPlus).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncBEDTPlus).Servers += 0
                m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncEndPoint).Servers += 0
            End If


            ' Go through all defined suites... summarize licenses for each 
            For Each kvpLicense As KeyValuePair(Of ProductIds, SPI_LicenseSummary) In m_cSyncLicense.cSPILicense.LicenseSummaries
                ' Logs every summary, including ones that end up with no row.
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Product=" & kvpLicense.Key.ToString & " " & kvpLicense.Value.ToString, True)

                ThisLicense = Nothing
                ' First Let's try to find out what they have
                Dim ProdId As ProductIds = kvpLicense.Key
                clsLicense = kvpLicense.Value
                Dim fUseLicense As Boolean = False
                ' Forces a row for these three product ids whenever ProductIds.SureSync allows
                ' activation, even if all their counts are zero.
                Select Case kvpLicense.Key
                    Case ProductIds.SureSyncDTCloud,
                        ProductIds.SureSyncDTPlus,
                        ProductIds.SureSyncPremium
                        If lstProductsAllowingActivation.Contains(ProductIds.SureSync) Then
                            fUseLicense = True
                        End If

                End Select

                ' A product otherwise gets a row only if at least one licensed or used count is
                ' above zero. For example, a summary with all counts at zero is left out.
                If fUseLicense OrElse clsLicense.UsedWrksta > 0 OrElse clsLicense.UsedServers > 0 OrElse clsLicense.UsedUndetermined > 0 OrElse clsLicense.Workstations > 0 OrElse clsLicense.Servers > 0 Then
                    StringProductName = cSPI.MELRADEX_ProductNameAndVersionFromId(ProdId)
                    ThisLicense = New LicenseItem With {.ProductName = StringProductName, .ProductId = ProdId}

                    ' Shows a date only when Expiration is a real date, not DateZero or DBDateZero
                    ' and below DBDateSafeMax, and paid licenses exist. Products that only have
                    ' trial licenses get no date in this column.
                    If clsLicense.Expiration <> MELRADEXBase.DateZero AndAlso clsLicense.Expiration <> MELRADEXBase.DBDateZero AndAlso clsLicense.Expiration < MELRADEXBase.DBDateSafeMax AndAlso clsLicense.Servers + clsLicense.Workstations > 0 Then
                        ThisLicense.Expiration = clsLicense.Expiration.ToShortDateString
                    End If

                    ThisLicense.Servers = String.Format("{0}", clsLicense.Servers)
                    ThisLicense.TrialServers = String.Format("{0}", clsLicense.TrialServers)
                    ' For ProductIds.SureSync with no server licenses, up to two used servers show
                    ' as blank. Three used servers would show "3".
                    If kvpLicense.Key = ProductIds.SureSync AndAlso clsLicense.Servers = 0 AndAlso clsLicense.UsedServers <= 2 Then
                        ThisLicense.UsedServers = ""
                    Else
                        ThisLicense.UsedServers = String.Format("{0}", clsLicense.UsedServers)
                    End If

                    ThisLicense.WorkStations = String.Format("{0}", clsLicense.Workstations)
                    ThisLicense.TrialWorkStations = String.Format("{0}", clsLicense.TrialWrksta)
                    ' For ProductIds.SureSync with no workstation licenses, the used workstation
                    ' cell is blank whatever the usage.
                    If kvpLicense.Key = ProductIds.SureSync AndAlso clsLicense.Workstations = 0 Then
                        ThisLicense.UsedWorkStations = ""
                    Else
                        ThisLicense.UsedWorkStations = String.Format("{0}", clsLicense.UsedWrksta)
                    End If

                    ThisLicense.UsedUndetermined = String.Format("{0}", clsLicense.UsedUndetermined)
                    ' A Limit1Total of zero means no byte limit, so the cell stays blank. With a
                    ' limit of 1000 and 400 used, the cell shows the formatted 600. At or above
                    ' the limit, catalog message 4137 replaces the number.
                    If clsLicense.Limit1Total <> 0 Then
                        If clsLicense.Limit1TotalCurrent >= clsLicense.Limit1Total Then
                            ThisLicense.BytesLeft = SPI_Msg(4137)
                        Else
                            ThisLicense.BytesLeft = cSPI.MELRADEX_ByteCountToString(clsLicense.Limit1Total - clsLicense.Limit1TotalCurrent)
                        End If
                    Else
                        ThisLicense.BytesLeft = ""
                    End If

                    ' Now, are there too many licenses for this product
                    If clsLicense.UsedServers > clsLicense.Servers Then
                        ' Do we have any licenses?
                        If clsLicense.Servers > 0 Then
                            strAlert = strAlert & String.Format(SPI_Msg(3216), StringProductName, clsLicense.UsedServers - clsLicense.Servers) & vbCrLf
                            ThisLicense.DisplayAlertIcon = True
                        ElseIf clsLicense.UsedServers > 2 Then
                            strAlert = strAlert & String.Format(SPI_Msg(3216), StringProductName, clsLicense.UsedServers - 2) & vbCrLf
                            ThisLicense.DisplayAlertIcon = True
                        End If
                    End If

                    If clsLicense.UsedWrksta > clsLicense.Workstations Then
                        ' Workstation overuse is not reported for ProductIds.SureSync when it has
                        ' any server licenses. It is reported for every other product. For
                        ' example, 3 licensed and 5 used reports 2.
                        If Not (kvpLicense.Key = ProductIds.SureSync AndAlso clsLicense.Servers <> 0) Then
                            strAlert = strAlert & String.Format(SPI_Msg(3217), StringProductName, clsLicense.UsedWrksta - clsLicense.Workstations) & vbCrLf
                            ThisLicense.DisplayAlertIcon = True
                        End If
                    End If

                    ' Check for licenses that will expire soon
                    If clsLicense.Servers + clsLicense.Workstations > 0 AndAlso
                        clsLicense.Expiration <> MELRADEXBase.DateZero AndAlso
                        clsLicense.Expiration <> MELRADEXBase.DBDateZero AndAlso
                        clsLicense.Expiration < MELRADEXBase.DBDateSafeMax Then
                        ' Once any row has a real expiry, the column becomes visible. No code here
                        ' hides it again, so it stays visible for later reloads.
                        ExpireColumn.IsVisible = True
                        ' Any paid license with a real expiry gets the alert icon, however far off
                        ' the date is.
                        ThisLicense.DisplayAlertIcon = True
                        ' Whole days from today. A date 10 days away gives 10 and uses the
                        ' near-expiry message 3218 with the day count. A date 30 days away uses
                        ' 3219. Past dates give negative values and also take the near-expiry
                        ' branch.
                        Expire = DateDiff(DateInterval.Day, Today, clsLicense.Expiration)
                        If Expire < 20 Then
                            strAlert = strAlert & String.Format(SPI_Msg(3218), StringProductName, Expire.ToString, clsLicense.Expiration.ToShortDateString) & vbCrLf
                        Else
                            strAlert = strAlert & String.Format(SPI_Msg(3219), StringProductName, clsLicense.Expiration.ToShortDateString) & vbCrLf
                        End If
                    End If

                    ' Check for trial licenses that will expire soon
                    If clsLicense.TrialServers + clsLicense.TrialWrksta > 0 AndAlso
                        clsLicense.Expiration <> MELRADEXBase.DateZero AndAlso
                        clsLicense.Expiration <> MELRADEXBase.DBDateZero AndAlso
                        clsLicense.Expiration < MELRADEXBase.DBDateSafeMax Then
                        ExpireColumn.IsVisible = True
                        ThisLicense.DisplayAlertIcon = True
                        Expire = DateDiff(DateInterval.Day, Today, clsLicense.Expiration)
                        If Expire < 20 Then
                            strAlert = strAlert & String.Format(SPI_Msg(3220), StringProductName, Expire.ToString, clsLicense.Expiration.ToShortDateString) & vbCrLf
                        Else
                            strAlert = strAlert & String.Format(SPI_Msg(3221), StringProductName, clsLicense.Expiration.ToShortDateString) & vbCrLf
                        End If
                    End If

                End If

                If ThisLicense IsNot Nothing Then
                    m_Licenses.Add(ThisLicense)

                End If
            Next


            Dim cLicenseSummary As SPI_LicenseSummary


            ' Adds a fallback message only when no alert was gathered and the chosen product has
            ' no server or workstation licenses. The product is chosen in order: DTCloud if it
            ' allows activation, else EndPoint, else ProductIds.SureSync.
            If lstProductsAllowingActivation.Contains(ProductIds.SureSyncDTCloud) Then
                cLicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncDTCloud)
                If Len(strAlert) = 0 AndAlso cLicenseSummary.Servers + cLicenseSummary.Workstations = 0 Then
                    strAlert = SPI_Msg(3249)
                End If
            ElseIf lstProductsAllowingActivation.Contains(ProductIds.SureSyncEndPoint) Then
                Dim clsSS As SPI_LicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSyncEndPoint)
                If Len(strAlert) = 0 AndAlso clsSS.Servers + clsSS.Workstations = 0 Then
                    strAlert = "You have no Endpoint licenses. "
                End If
            Else
                cLicenseSummary = m_cSyncLicense.cSPILicense.LicenseSummary(ProductIds.SureSync)
                If Len(strAlert) = 0 AndAlso cLicenseSummary.Servers + cLicenseSummary.Workstations = 0 Then
                    strAlert = SPI_Msg(4167)
                End If
            End If

            ' Do we have any messages?
            If Len(strAlert) > 0 OrElse Len(LicMsg) > 0 Then
                strAlert = LicMsg & vbCrLf & strAlert
                txtMsgs.Text = strAlert
            Else
                ' Hides the message area when there is nothing to show.
                txtMsgs.Visibility = Visibility.Collapsed
            End If

            Me.Title = cSPI.ProductName & SPI_Msg(3222)

            Dim cl As Integer = 0
            Dim cul As Integer = 0
            Dim cuu As Integer = 0
            Dim nUsedLicensed As Integer = 0
            Dim nUsedUndetermined As Integer = 0
            ' Get number of activated licenses
            For Each ProductId As ProductIds In lstProductsAllowingActivation
                Dim LicenseCount As Integer = m_cSyncLicense.NumActivated(ProductId, nUsedLicensed, nUsedUndetermined)
                cl += LicenseCount
                cul += nUsedLicensed
                cuu += nUsedUndetermined

            Next

            ' The undetermined part is added only when cuu is above zero. The licensed-used total
            ' always appears on its own line.
            txtActivations.Text = String.Format(SPI_Msg(6436), cl) + (If(cuu > 0, String.Format(SPI_Msg(6437), cuu), "")) + vbCrLf + String.Format(SPI_Msg(6445), cul)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            ' Runs whether or not an exception occurred, pairing with the MELRADEXEnter call
            ' above.
            cSPI.MELRADEXExit(Lvl)
        End Try

    End Sub

    Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("305")
    End Sub

    Private Sub LicensesGird_PreviewDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Marks double clicks that did not start inside a grid row, such as on a header or empty
        ' space, as handled, so they go no further and the row handler below does not act on them.
        e.Handled = DirectCast(e.OriginalSource, FrameworkElement).ParentOfType(Of GridViewRow)() Is Nothing
    End Sub

    Private Sub LicensesGrid_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        Try
            If rgvLicenses.SelectedItem Is Nothing Then Return
            Dim pid As ProductIds = DirectCast(rgvLicenses.SelectedItem, LicenseItem).ProductId
            ' Negative product ids have no machine list to show, so the click is ignored.
            If CInt(pid) < 0 Then Return

            Dim sb As New StringBuilder(512)
            sb.Append(m_cSyncLicense.MachineList(pid, True, True, True, True))
            ' When the machine list is empty, a message naming the product is shown in its place,
            ' so the alert is never blank.
            If sb.Length = 0 Then sb.AppendFormat(SPI_Msg(6181), cSPI.MELRADEX_ProductNameAndVersionFromId(pid))
            g_WPFThemes.DisplayAlert(sb.ToString, Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        End Try

    End Sub

    Private Sub ImportLicense_Click(sender As Object, e As RoutedEventArgs)
        Dim Lvl As Integer

        Try
            Lvl = cSPI.MELRADEXEnter(ModuleName & ".ImportLicense_Click")
            ' Disables this window while the import dialog is open. Finally turns it back on even
            ' if the import throws.
            Me.IsEnabled = False
            Dim ErrorMsg As String = ""
            Dim frmSyncLicenseDisplay As New ImportLicenseForm()
            frmSyncLicenseDisplay.DisplayLicenseImport(Me, m_cSyncLicense, ErrorMsg)

            ' Reloads with refresh on, so GetLicenses picks up the imported license. Any ErrorMsg
            ' from the import shows at the top of the message area.
            LoadLicenseDisplay(ErrorMsg, True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            Me.IsEnabled = True
            cSPI.MELRADEXExit(Lvl)
        End Try

    End Sub

    Private Sub Activations_Click(sender As Object, e As RoutedEventArgs)
        Dim Lvl As Integer

        Try
            Lvl = cSPI.MELRADEXEnter(ModuleName & ".Activations_Click")
            ' Disables this window while the activation dialog is open. Finally turns it back on
            ' even if the dialog throws.
            Me.IsEnabled = False
            Dim frmActivations As New ActivateServerForm()
            frmActivations.DisplayActivations(Me, m_cSyncLicense)
            ' Refreshes after the dialog closes so that the activation totals and rows reflect any
            ' changes made there.
            LoadLicenseDisplay("", True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
        Finally
            Me.IsEnabled = True
            cSPI.MELRADEXExit(Lvl)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the theme to the window, grid and panel, then replaces column headers with
    ''' multi-line text. Each header is found by its column name in the grid.
    ''' </summary>
    Private Sub LicenseForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)

        g_WPFThemes.SetRadGridviewTheme(rgvLicenses)

        g_WPFThemes.SetPanelToTheme(panelPage)


        rgvLicenses.Columns("Servers").Header = "Server" & vbCrLf & "Licenses"
        rgvLicenses.Columns("TrialServers").Header = "Trial" & vbCrLf & "Licenses"
        rgvLicenses.Columns("UsedServers").Header = "Used" & vbCrLf & "Server" & vbCrLf & "Licenses*"
        rgvLicenses.Columns("WorkStations").Header = "Workstation" & vbCrLf & "Licenses"
        rgvLicenses.Columns("TrialWorkStations").Header = "Trial" & vbCrLf & "Workstations"
        rgvLicenses.Columns("UsedWorkStations").Header = "Used" & vbCrLf & "Workstations"
        rgvLicenses.Columns("UsedUndetermined").Header = "Used" & vbCrLf & "Undetermined"
        rgvLicenses.Columns("BytesLeft").Header = "MBytes" & vbCrLf & "Left"

    End Sub

    Private Sub m_cSyncLicense_GettingServerInfo(ServerName As String) Handles m_cSyncLicense.GettingServerInfo
    End Sub

    Private Sub LicenseForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' On every resize, fits the window back onto the screen.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub

End Class
