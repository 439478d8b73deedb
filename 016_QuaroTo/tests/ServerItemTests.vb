''' <summary>
''' Server items as the server set loads them from the Servers table (CreateServerItem): the
''' Security/Security2 check voids a row changed behind the program's back; and the change
''' tracking that decides what UpdateDatabase writes for an agent connection.
''' </summary>
Public Class ServerItemTests

    Private Shared Function NewServerRow(ServerId As Integer, Name As String) As Server
        Return New Server With {.ServerId = ServerId, .ServerName = Name, .SID = "", .DomainName = "", .Provider = "",
                                .Security = "", .Security2 = 0, .DateChecked = New Date(2024, 3, 9),
                                .Flags = SureSyncEnums.ServersFlags.Workstation, .VersionMajor = 10, .VersionMinor = 0,
                                .SV_Type = &H1003, .SV_Flags = 1, .LicensedUse = 4, .ProductUse = 4}
    End Function

    ' A new server gets its Security values at creation; the same row read back from the database is accepted.
    <Fact>
    Public Sub NewServer_SecuredRow_LoadsBackValid()
        Dim Created As New MELRADEXServerItem(NewServerRow(7, "AGENT7"), False)
        Assert.NotEqual("", Created.ServersRow.Security)

        Dim Loaded As New MELRADEXServerItem(Created.ServersRow.Clone(), True)
        Assert.False(Loaded.ServerVoid)
        Assert.Equal(10, Loaded.VersionMajor)
        Assert.True(Loaded.IsServer)
        Assert.Equal(SureSyncEnums.ServersFlags.Workstation, Loaded.Flags And SureSyncEnums.ServersFlags.Workstation)
        Assert.Equal(4, CInt(Loaded.LicensedUse))
    End Sub

    ' A row whose checked columns were changed after its checksum, or whose Security names another
    ' server, is void: no licensed use, not a workstation, server details to be fetched again.
    <Fact>
    Public Sub StoredServer_TamperedRow_IsVoid()
        Dim Secured = New MELRADEXServerItem(NewServerRow(8, "AGENT8"), False).ServersRow

        Dim Tampered = Secured.Clone()
        Tampered.LicensedUse = 6
        Dim Item As New MELRADEXServerItem(Tampered, True)
        Assert.True(Item.ServerVoid)
        Assert.NotNull(Item.ServerVoidReason)
        Assert.Equal(0, CInt(Item.LicensedUse))
        Assert.Equal(0, CInt(Item.Flags And SureSyncEnums.ServersFlags.Workstation))
        Assert.Equal(LandaRia.MELRADEXBase.DBDateZero, Item.ServersRow.DateChecked)
        Assert.False(Item.IsServer)

        Dim Renamed = Secured.Clone()
        Renamed.Security = New MELRADEXServerItem(NewServerRow(8, "OTHER"), False).ServersRow.Security
        Dim Item2 As New MELRADEXServerItem(Renamed, True)
        Assert.True(Item2.ServerVoid)
        Assert.Equal(0, CInt(Item2.LicensedUse))
    End Sub

    ' Only real edits of a stored connection are written; a value set back, or the audit stamp alone, is not.
    <Fact>
    Public Sub StoredConnection_ChangeTracking()
        Dim Row As New AgentConnection With {.ConnectionId = Guid.NewGuid, .SourceAgentId = 3, .AccessName = "AGENT3",
                                             .Priority = 100, .SendIPAddress = "", .AlterUser = ""}
        Dim Conn As New ConnectionItem(Nothing, Row, True)
        Assert.False(Conn.ConnectionHasChanges)

        Conn.AlterDate = Date.UtcNow
        Assert.False(Conn.ConnectionHasChanges)

        Conn.Priority = 50
        Assert.True(Conn.ConnectionHasChanges)
        Conn.Priority = 100
        Assert.False(Conn.ConnectionHasChanges)

        Conn.Latency = 12
        Assert.True(Conn.ConnectionHasChanges)

        Dim Added As New ConnectionItem(Nothing, Row.Clone(), False)
        Assert.True(Added.ConnectionHasChanges)
    End Sub

    ' A server-default HTTP listen config stored with port 0 stays the server's default: nothing to write.
    <Fact>
    Public Sub StoredServerDefaultConfig_WithPortUnset_IsNotRewritten()
        Dim Row As New SyncSQLDBLib.AgentConfig With {.AgentConfigId = Guid.NewGuid, .AgentId = 3, .PortNumber = 0,
                                                      .BindingType = MFTEnums.BindingTypes.wcf_WSDualHttpBinding, .EncryptionType = 0,
                                                      .ListenAccessName = "", .Flags = MFTEnums.AgentConfig_Flags.ServerDefaultConfig, .AlterUser = ""}
        Dim Config As New QuaroTo.AgentConfig(Nothing, Row, True)
        Config.PrepareForWrite(Nothing)
        Assert.Equal(MFTEnums.AgentConfig_Flags.ServerDefaultConfig, Config.Flags)
        Assert.False(Config.AgentConfigHasChanges)
    End Sub
End Class
