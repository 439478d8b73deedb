Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' The licence check as a program without a user interface runs it, with the objects the scheduler
''' makes (MELRADEXBase, SPIBaseW, SyncSQLDB, SyncCommon). SyncLicense's constructor stops at the
''' signature check, which refuses the unsigned assembly built here (and names WPF's Application,
''' which Mono lacks): the test begins behind it, with the fields the constructor sets. Under Mono
''' the licence load (GetLicenses names a WPF window) ends in its error path, as with no licence.
''' </summary>
Public Class SyncLicenseTests

    <Fact>
    Public Sub WithNoLicenceLoadedVerifyLicenseTakesItsNoLicenceBranchAndFailsWithoutAUserInterface()
        Dim cSPI As New MELRADEXBase("SureSync", MELRADEXBase.ProductIds.SureSync, "10.0.0.0", "10.0.0.0", False, MELRADEXBase.MELRADEXProgramIds.SyncCmd) With {.NoUserInterface = True}
        Dim cSPIW As New SPIStdBaseWLib.SPIBaseW(cSPI)
        Dim Common As New SyncCommonLib.SyncCommon(cSPI, cSPIW, True, New SyncSQLDBLib.SyncSQLDB(cSPI))

        Dim License = CType(FormatterServices.GetUninitializedObject(GetType(SyncLicense)), SyncLicense)
        GetType(SyncLicense).Assembly.GetType("SyncLicenseLib.SyncPreview.SPICommonSource", True).GetProperty("cSPI", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, cSPI)
        Dim SetShared = Sub(Name As String, Value As Object) GetType(SyncLicense).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Value)
        SetShared("g_cSPIW", cSPIW)
        SetShared("cSyncCommon", Common)
        SetShared("cSyncDBAccess", Common.cSyncDBAccess)

        Assert.False(License.VerifyLicense(False, False))
        Assert.Empty(License.cSPILicense.LicenseSummaries)
        Assert.Equal(ElvaVo.SureSyncEnums.SyncStsTypes.kSyncWarning, Common.SyncStatus)
    End Sub

End Class
