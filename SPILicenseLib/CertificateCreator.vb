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
    ''' The certificate is encoded here (X.509 v1, DER), so it is made the same way on every runtime.
    ''' </summary>
    Public Shared Function CreateSelfSignCertificate(certSubjectName As X500DistinguishedName, startTime As DateTime, endTime As DateTime,
                                                     certStroreLocations As CertStoreLocations, keyContainerName As String) As X509Certificate2
        Dim Location As StoreLocation = If(certStroreLocations = CertStoreLocations.CurrentComputerPersonal, StoreLocation.LocalMachine, StoreLocation.CurrentUser)
        Dim Csp As New CspParameters(24) With {.KeyContainerName = keyContainerName} ' PROV_RSA_AES
        If Location = StoreLocation.LocalMachine Then Csp.Flags = CspProviderFlags.UseMachineKeyStore
        Dim Rsa As New RSACryptoServiceProvider(2048, Csp) With {.PersistKeyInCsp = True}
        Dim Key As RSAParameters = Rsa.ExportParameters(False)
        Dim SerialNo As Byte() = Guid.NewGuid().ToByteArray()
        SerialNo(0) = CByte((SerialNo(0) And &H7F) Or &H1)
        Dim Sha256WithRsa As Byte() = Der(&H30, New Byte() {&H6, &H9, &H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H1, &HB}, New Byte() {&H5, &H0})
        Dim RsaEncryption As Byte() = Der(&H30, New Byte() {&H6, &H9, &H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H1, &H1}, New Byte() {&H5, &H0})
        Dim PublicKey As Byte() = Der(&H30, DerInteger(Key.Modulus), DerInteger(Key.Exponent))
        Dim Tbs As Byte() = Der(&H30,
            DerInteger(SerialNo), Sha256WithRsa, certSubjectName.RawData,
            Der(&H30, DerTime(startTime), DerTime(endTime)),
            certSubjectName.RawData,
            Der(&H30, RsaEncryption, Der(&H3, New Byte() {0}, PublicKey)))
        Dim Signature As Byte() = Rsa.SignData(Tbs, CryptoConfig.MapNameToOID("SHA256"))
        Dim Cert As X509Certificate2 = New X509Certificate2(Der(&H30, Tbs, Sha256WithRsa, Der(&H3, New Byte() {0}, Signature))).CopyWithPrivateKey(Rsa)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' Mono joins a stored certificate to the key container (default provider type) named by
            ' the hex hash of its signed part, with the signature's algorithm (SHA-256 here).
            Dim MonoName As String = BitConverter.ToString(SHA256.Create().ComputeHash(Tbs)).Replace("-", "")
            Using MonoKey As New RSACryptoServiceProvider(New CspParameters() With {.KeyContainerName = MonoName, .Flags = Csp.Flags})
                MonoKey.ImportParameters(Rsa.ExportParameters(True))
                MonoKey.PersistKeyInCsp = True ' saves the imported key (set before the import, Mono would save a new one)
            End Using
        End If
        Dim Store As New X509Store(StoreName.My, Location)
        Try
            Store.Open(OpenFlags.ReadWrite)
            Store.Add(Cert)
        Finally
            Store.Close()
        End Try
        Return Cert
    End Function

    ''' <summary>A DER element: tag, length, then the parts one after another.</summary>
    Private Shared Function Der(Tag As Byte, ParamArray Parts As Byte()()) As Byte()
        Dim Body As Byte() = Parts.SelectMany(Function(b) b).ToArray()
        Dim Length As New List(Of Byte)
        Dim n As Integer = Body.Length
        Do
            Length.Insert(0, CByte(n And &HFF))
            n >>= 8
        Loop While n > 0
        If Body.Length >= &H80 Then Length.Insert(0, CByte(&H80 Or Length.Count))
        Return New Byte() {Tag}.Concat(Length).Concat(Body).ToArray()
    End Function

    ''' <summary>A DER INTEGER of an unsigned big-endian number.</summary>
    Private Shared Function DerInteger(Unsigned As Byte()) As Byte()
        Dim v As Byte() = Unsigned.SkipWhile(Function(b) b = 0).ToArray()
        If v.Length = 0 OrElse (v(0) And &H80) <> 0 Then v = New Byte() {0}.Concat(v).ToArray()
        Return Der(&H2, v)
    End Function

    ''' <summary>UTCTime up to 2049, GeneralizedTime after, as RFC 5280 asks.</summary>
    Private Shared Function DerTime(Value As DateTime) As Byte()
        Dim u As DateTime = Value.ToUniversalTime()
        Dim Inv = Globalization.CultureInfo.InvariantCulture
        If u.Year < 2050 Then Return Der(&H17, Text.Encoding.ASCII.GetBytes(u.ToString("yyMMddHHmmss", Inv) & "Z"))
        Return Der(&H18, Text.Encoding.ASCII.GetBytes(u.ToString("yyyyMMddHHmmss", Inv) & "Z"))
    End Function

End Class
