Imports System.IO

Public Class LicenseTests

    Private Shared Function NewLicense() As SPILicense
        Return New SPILicense(New MELRADEXBase("SPI", MELRADEXBase.ProductIds.Sync_516, "10.0.0.0", "10.0.0.0"))
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("not a licence")>
    <InlineData("<?xml version=""1.0""?><License OrgId=""6f0c1b9e-3c1e-4d43-9b57-0f2a3f1f0c11"" OrgName=""Org""><Product Id=""1"" Servers=""99"" Workstations=""99"" Expiration=""2099-01-01""/><Signature>AAAA</Signature></License>")>
    <InlineData("<SPITempLicense><Machine Product=""1"" Name=""WS1"" SID="""" NICMAC="""" Flags=""0"" Servers=""1"" Workstations=""0""/></SPITempLicense>")>
    Public Sub Any_primary_licence_text_is_refused_and_nothing_is_licensed(LicenseText As String)
        Using Lic = NewLicense()
            Assert.Throws(Of ApplicationException)(Sub() Lic.LoadLicenseString(LicenseText, False))
            Dim lsum = Lic.LicenseSummary(Lic.PrimaryProductId)
            Assert.Equal(0, lsum.Servers + lsum.Workstations + lsum.TrialServers + lsum.TrialWrksta)
            ' A lookup adds no product: a licence check that counts the summaries finds none.
            Assert.Empty(Lic.LicenseSummaries)
            Assert.Empty(Lic.ProductsAllowingActivation)
            Assert.Equal(Guid.Empty, Lic.LicensedOrgId)
            Assert.Throws(Of ApplicationException)(Sub() Lic.UseLicense())
        End Using
    End Sub

    <Fact>
    Public Sub A_machine_waiting_for_activation_stays_in_the_temp_licence_and_is_never_licensed()
        Dim TempXml As String
        Using Lic = NewLicense()
            ' As 022 starts it from the audit text that holds an activation request.
            Lic.CreateTempLicenseDB("<SPITempLicense><Machine Product=""" & CInt(MELRADEXBase.ProductIds.Sync_516) & """ Name=""ws1"" SID="""" NICMAC="""" Flags=""0"" Servers=""1"" Workstations=""0""/></SPITempLicense>")
            Dim Updated As Boolean, NumActivated As Integer = -1, NumNeed As Integer
            Assert.False(Lic.SaveLicenseChanges(Updated, NumActivated, NumNeed))
            Assert.Equal(0, NumActivated)
            Assert.Equal(1, NumNeed)
            Assert.Equal("", Lic.PrimaryLicenseXML())
            TempXml = Lic.TempLicenseXML
        End Using
        Using Lic = NewLicense()
            Lic.LoadLicenseString(TempXml, True)
            Lic.ComputeUsageFromActivations(MELRADEXBase.ProductIds.Sync_516)
            Dim lsum = Lic.LicenseSummary(MELRADEXBase.ProductIds.Sync_516)
            Dim am = lsum.FindActiveMachine("", "", "WS1")
            Assert.False(am.IsLicensed)
            Assert.True(am.FromTempLicense)
            Assert.Equal(1, lsum.UsedServers)
            Assert.Equal(0, lsum.Servers)
            Assert.Throws(Of ApplicationException)(Sub() Lic.UseLicense())
        End Using
    End Sub

    <Fact>
    Public Sub LoadLicenses_without_a_licence_file_reports_no_licence()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Try
            File.WriteAllText(Path.Combine(Dir, "trial.lic"), "<License><Product Id=""1"" Servers=""5""/></License>")
            Using Lic = NewLicense()
                Assert.Throws(Of ApplicationException)(Sub() Lic.LoadLicenses(Path.Combine(Dir, "perm.lic"), Path.Combine(Dir, "temp.lic"), Path.Combine(Dir, "none.lic"), Path.Combine(Dir, "1.adt")))
                Assert.Throws(Of ApplicationException)(Sub() Lic.LoadLicenses(Path.Combine(Dir, "perm.lic"), Path.Combine(Dir, "temp.lic"), Path.Combine(Dir, "trial.lic"), Path.Combine(Dir, "1.adt")))
                Assert.Equal(0, Lic.LicenseSummary(MELRADEXBase.ProductIds.Sync_516).Servers)
            End Using
        Finally
            Directory.Delete(Dir, True)
        End Try
    End Sub

End Class
