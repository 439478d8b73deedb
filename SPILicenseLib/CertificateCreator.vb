Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Finds the product's certificates in the personal store and makes a self-signed one with a
''' persisted RSA key where none is found.
''' </summary>
Public NotInheritable Class CertificateCreator

    Public Enum CertStoreLocations
        CurrentComputerPersonal = 0
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' All certificates of the personal store at Location that match FindValue by FindType (expired
    ''' ones too). An empty collection when none matches.
    ''' </summary>
    Public Shared Function FindCerts(Location As StoreLocation, FindValue As Object, FindType As X509FindType) As X509Certificate2Collection
        Dim Store As New X509Store(StoreName.My, Location)
        Try
            Store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            Return Store.Certificates.Find(FindType, FindValue, False)
        Catch ex As CryptographicException
            ' A store that does not exist yet holds no certificate.
            Return New X509Certificate2Collection()
        Finally
            Store.Close()
        End Try
    End Function

    ''' <summary>
    ''' The matching certificate that stays valid longest, or Nothing when none matches.
    ''' </summary>
    Public Shared Function FindCert(Location As StoreLocation, FindValue As Object, FindType As X509FindType) As X509Certificate2
        Dim Found As X509Certificate2 = Nothing
        For Each c As X509Certificate2 In FindCerts(Location, FindValue, FindType)
            If Found Is Nothing OrElse c.NotAfter > Found.NotAfter Then Found = c
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Makes a self-signed RSA 2048 / SHA-256 certificate whose private key is kept in the key
    ''' container keyContainerName, and adds it to the personal store of certStroreLocations.
    ''' </summary>
    Public Shared Function CreateSelfSignCertificate(certSubjectName As X500DistinguishedName, startTime As DateTime, endTime As DateTime,
                                                     certStroreLocations As CertStoreLocations, keyContainerName As String) As X509Certificate2
        Dim Location As StoreLocation = If(certStroreLocations = CertStoreLocations.CurrentComputerPersonal, StoreLocation.LocalMachine, StoreLocation.CurrentUser)
        Dim Csp As New CspParameters(24) With {.KeyContainerName = keyContainerName} ' PROV_RSA_AES
        If Location = StoreLocation.LocalMachine Then Csp.Flags = CspProviderFlags.UseMachineKeyStore
        Using Rsa As New RSACryptoServiceProvider(2048, Csp)
            Rsa.PersistKeyInCsp = True
            Dim Request As New CertificateRequest(certSubjectName, Rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim Cert As X509Certificate2 = Request.CreateSelfSigned(New DateTimeOffset(startTime), New DateTimeOffset(endTime))
            Dim Store As New X509Store(StoreName.My, Location)
            Try
                Store.Open(OpenFlags.ReadWrite)
                Store.Add(Cert)
            Finally
                Store.Close()
            End Try
            Return Cert
        End Using
    End Function

End Class
