Imports LandaRia

Namespace SyncLog
''' <summary>
''' The About box the backstage Help page opens (MainWindow.xaml.vb About_Click): product name, description,
''' version, copyright years and licensee, shown modally.
''' </summary>
Partial Public Class About
    Private m_SPI As MELRADEXBase

    Public Sub New(ByVal clsspi As MELRADEXBase)
        m_SPI = clsspi
        InitializeComponent()
    End Sub

    Public Sub DisplayAbout(ByVal ProdName As String, ByVal ProdDesc As String, ByVal CopyrightYears As String, ByVal Version As String, ByVal CustName As String)
        MainGroup.Header = ProdName
        txtVersion.Text = "Version " & Version
        txtDescription.Text = ProdDesc
        txtCopyright.Text = "Copyright " & ChrW(169) & " " & CopyrightYears
        txtCustName.Text = CustName
        Me.ShowDialog()
    End Sub
End Class
End Namespace
