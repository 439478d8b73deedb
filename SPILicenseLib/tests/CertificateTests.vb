Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class CertificateTests

    <Fact>
    Public Sub FindCert_finds_a_created_certificate_with_its_key_and_takes_the_one_valid_longest()
        Dim Subject As String = "CN=SPILicenseLib-Test-" & Guid.NewGuid().ToString("N") & ", O=Test"
        Dim Made As New List(Of X509Certificate2)
        Try
            For Each Years In {1, 5, 2}
                Made.Add(CertificateCreator.CreateSelfSignCertificate(certSubjectName:=New X500DistinguishedName(Subject),
                    startTime:=DateTime.UtcNow.AddDays(-2), endTime:=DateTime.UtcNow.AddYears(Years),
                    certStroreLocations:=CertificateCreator.CertStoreLocations.CurrentComputerPersonal, keyContainerName:="SPILicenseLib Test " & Years))
            Next
            Assert.Equal(3, CertificateCreator.FindCerts(StoreLocation.LocalMachine, Subject, X509FindType.FindBySubjectDistinguishedName).Count)
            Dim Found = CertificateCreator.FindCert(StoreLocation.LocalMachine, Subject, X509FindType.FindBySubjectDistinguishedName)
            Assert.Equal(Made(1).Thumbprint, Found.Thumbprint)
            ' The stored certificate's private key decrypts what its public key encrypted.
            Dim Cipher As Byte() = CType(Found.PublicKey.Key, RSACryptoServiceProvider).Encrypt(New Byte() {1, 2, 3}, True)
            Using oasy As New SPICrypto.Asymmetric
                Assert.Equal(New Byte() {1, 2, 3}, oasy.Decrypt(New SPICrypto.Data(Cipher), Found.PrivateKey.ToXmlString(True)).Bytes)
            End Using
            Assert.Null(CertificateCreator.FindCert(StoreLocation.LocalMachine, "CN=none-" & Guid.NewGuid().ToString("N"), X509FindType.FindBySubjectDistinguishedName))
        Finally
            Dim Store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            Store.Open(OpenFlags.ReadWrite)
            For Each c In Made
                Store.Remove(c)
                ' Under Mono the key is also kept under the hex SHA-256 of the signed part.
                DropKey(New CspParameters() With {.KeyContainerName = BitConverter.ToString(SHA256.Create().ComputeHash(SignedPart(c.RawData))).Replace("-", "")})
            Next
            Store.Close()
            For Each Years In {1, 5, 2}
                DropKey(New CspParameters(24) With {.KeyContainerName = "SPILicenseLib Test " & Years})
            Next
        End Try
    End Sub

    Private Shared Sub DropKey(Csp As CspParameters)
        Csp.Flags = CspProviderFlags.UseMachineKeyStore
        Using Key As New RSACryptoServiceProvider(Csp)
            Key.PersistKeyInCsp = False
            Key.Clear()
        End Using
    End Sub

    ''' <summary>The first element (the signed part) of a DER certificate.</summary>
    Private Shared Function SignedPart(Der As Byte()) As Byte()
        Dim i As Integer = 2 + If(Der(1) >= &H80, Der(1) And &H7F, 0)
        Dim n As Integer = Der(i + 1), Head As Integer = 2
        If n >= &H80 Then
            Head += n And &H7F
            n = 0
            For k As Integer = i + 2 To i + Head - 1
                n = n * 256 + Der(k)
            Next
        End If
        Return Der.Skip(i).Take(Head + n).ToArray()
    End Function

End Class
