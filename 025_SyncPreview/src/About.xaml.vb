' Fills and shows a modal About window from product, version and license strings handed in by the
' caller. Several fields are filled by substituting a value into placeholder text already in the
' control, and others are overwritten outright. The license group is hidden when both customer
' name and expiration are empty. Contact hyperlinks get their visible text set here, and clicking
' one opens its URI through the operating system. On load, the window takes the application theme
' and is fitted onto the screen.
Imports System.Data.Entity
Imports System.Security.Permissions
Imports System.Windows.Controls
Imports ValriRiaLib
Imports GalbeTec
Imports ElvaVo
Imports LandaRia.CommonIncludes
Imports LandaRia
Imports QuaroTo
Imports ZendaTec
Imports SPILicenseLib
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SPIStdBaseWLib
Imports LandaRia.cFileFolderInfo
Imports SPIComServiceSetLib
Imports System.Windows

Namespace SyncPreview
Public Class About
    ''' <summary>
    ''' The arguments are only read, never reassigned. Any exception is reported through the two
    ''' error helpers, which means ShowDialog is skipped and no window appears.
    ''' </summary>
    Public Sub DisplayAbout(ByRef ProdName As String, _
                                ByRef ProdDesc As String, _
                                ByRef CopyrightYears As String, _
                                ByRef Version As String, _
                                ByRef CustName As String, _
                                ByRef OrgId As String, _
                                ByRef Expiration As String)


        Try
            MainGroup.Header = ProdName
            ' Replace works on the control's current text, so the markup must contain the
            ' placeholder. For example, "Version %Ver%" with "2.1" becomes "Version 2.1". A second
            ' call finds no placeholder and keeps the first value.
            txtVersion.Text = Replace(txtVersion.Text, "%Ver%", Version)
            txtDescription.Text = ProdDesc
            txtCopyright.Text = Replace(txtCopyright.Text, "%Years%", CopyrightYears)

            txtCustName.Text = CustName
            ' An empty OrgId blanks the line rather than leaving the raw placeholder visible.
            If Len(OrgId) > 0 Then
                txtOrgId.Text = Replace(txtOrgId.Text, "%OrgId%", OrgId)
            Else
                txtOrgId.Text = String.Empty
            End If

            txtExpiration.Text = Expiration

            ' Hidden keeps the group's layout space; only the case where both fields are empty
            ' hides it.
            If Len(txtCustName.Text) = 0 AndAlso Len(txtExpiration.Text) = 0 Then
                GroupLicense.Visibility = Windows.Visibility.Hidden
            End If

            Dim sContact As String = "Support@vendor.example"
            ' Clearing first makes each call replace the link text instead of appending a second
            ' run.
            hlSupport.Inlines.Clear()
            hlSupport.Inlines.Add(sContact)
            If String.IsNullOrEmpty(sContact) Then
                txtSupport.Visibility = Windows.Visibility.Hidden
            End If

            sContact = "Sales@vendor.example"
            hlSales.Inlines.Clear()
            hlSales.Inlines.Add(sContact)
            If String.IsNullOrEmpty(sContact) Then
                txtSales.Visibility = Windows.Visibility.Hidden
            End If

            sContact = "www.vendor.example"
            hlWebsite.Inlines.Clear()
            hlWebsite.Inlines.Add(sContact)
            If String.IsNullOrEmpty(sContact) Then
                txtSales.Visibility = Windows.Visibility.Hidden
            End If

            txtPhone.Text = "+1-555-0100"

            ' Comes last so every field is set before the window blocks as a modal dialog.
            ShowDialog()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try
    End Sub

    Private Sub ContactNavigation_Requested(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        If e.Uri IsNot Nothing Then
            ' Passes the URI string to Process.Start, so whichever handler is registered for that
            ' scheme opens it.
            Process.Start(e.Uri.ToString())
        End If
    End Sub

    Public Sub New(ByVal clsspi As MELRADEXBase)
        InitializeComponent()


        ' Bindings in the markup resolve against this window's own properties.
        DataContext = Me
    End Sub

    Private Sub About_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)

        WPFScreen.FitOntoScreen(Me)
    End Sub

End Class
End Namespace
