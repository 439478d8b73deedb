' A group picked in the Active Directory dialog is stored on an object's security row under
' DirectoryEntryInfo.NameWithDomain (TreeObjectItem.AddSecurityItem).
Public Class DirectoryEntryInfoTests

    <Fact>
    Public Sub AFoundAccountIsNamedWithItsDomainAndATypedQualifiedNameIsKept()
        Assert.Equal("SALES\Backup Operators", New DirectoryEntryInfo(Nothing) With {.Name = "Backup Operators", .DomainName = "SALES"}.NameWithDomain())
        Assert.Equal("SALES\jsmith", New DirectoryEntryInfo(Nothing) With {.Name = "SALES\jsmith", .DomainName = "SALES"}.NameWithDomain())
        Assert.Equal("Everyone", New DirectoryEntryInfo(Nothing) With {.Name = "Everyone", .DomainName = ""}.NameWithDomain())
    End Sub
End Class
