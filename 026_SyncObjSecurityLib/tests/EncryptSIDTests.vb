''' <summary>
''' The sealed SID of a permission row (SyncObjSecurity.EncryptSID, read back by the DecryptSID check that
''' VerifySecurityRecords runs on every row before it deletes the ones that fail).
''' </summary>
Public Class EncryptSIDTests

    Private Shared ReadOnly Security As New SyncObjSecurity(New MELRADEXBase("Test", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"), Nothing,
                                                             New SyncCommon(New MELRADEXBase("Test", MELRADEXBase.ProductIds.Undefined, "1.0", "1.0"), Nothing))

    Private Shared Function Row() As SecurityDefn
        Return New SecurityDefn With {.DesktopFolderId = 3, .ScheduleId = 12, .RelationId = 0, .SecurityId = 41, .Flags = 0,
            .GroupName = "OFFICE/Domain Admins", .Permissions = CInt(ElvaVo.MELRADEXEnums.PermissionGrantedFlags.User),
            .AlterDate = New Date(2030, 5, 17, 8, 0, 0), .AlterUser = "tester"}
    End Function

    ' DecryptSID is private: VerifySecurityRecords calls it with a row read from the database.
    Private Shared Function Verify(SecurityRow As SecurityDefn, ByRef SID As String) As Boolean
        Dim Args As Object() = {SID, SecurityRow}
        Dim Valid = CBool(GetType(SyncObjSecurity).GetMethod("DecryptSID", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Security, Args))
        SID = CStr(Args(0))
        Return Valid
    End Function

    <Fact>
    Public Sub SealedRow_ReadsBackItsSID()
        Dim SecurityRow = Row()
        SecurityRow.SID = Security.EncryptSID("S-1-5-21-1000-512", SecurityRow)
        Assert.StartsWith("S-1-5-21-1000-512|", SecurityRow.SID)
        Dim SID As String = ""
        Assert.True(Verify(SecurityRow, SID))
        Assert.Equal("S-1-5-21-1000-512", SID)
        ' Sealing again keeps only the SID before the first "|".
        Assert.StartsWith("S-1-5-21-1000-512|", Security.EncryptSID(SecurityRow.SID, SecurityRow))
    End Sub

    <Fact>
    Public Sub AlteredPermissionsOrGroup_FailTheSeal_ButBit1000IsIgnored()
        Dim SecurityRow = Row()
        SecurityRow.SID = Security.EncryptSID("S-1-5-32-544", SecurityRow)
        Dim SID As String = ""

        SecurityRow.Permissions = SecurityRow.Permissions Or &H1000
        Assert.True(Verify(SecurityRow, SID))

        SecurityRow.Permissions = SecurityRow.Permissions Xor &H1
        Assert.False(Verify(SecurityRow, SID))

        SecurityRow = Row()
        SecurityRow.SID = Security.EncryptSID("S-1-5-32-544", SecurityRow)
        SecurityRow.GroupName = "OFFICE/Everyone"
        Assert.False(Verify(SecurityRow, SID))

        SecurityRow = Row()
        SecurityRow.SID = Security.EncryptSID("S-1-5-32-544", SecurityRow)
        SecurityRow.SecurityId += 1
        Assert.False(Verify(SecurityRow, SID))
    End Sub

    <Fact>
    Public Sub UnsealedRow_PassesAsAShadowCopy()
        ' A row with no "|" in its SID was built from the password record: it is valid and gets sealed later.
        Dim SecurityRow = Row()
        SecurityRow.SID = "S-1-5-32-545"
        Dim SID As String = ""
        Assert.True(Verify(SecurityRow, SID))
        Assert.Equal("S-1-5-32-545", SID)
    End Sub

End Class
