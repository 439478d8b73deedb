Public Class ServerCertTests

    ' Reads the server certificate and key the service base keeps for its hosts.
    Private Class HostKeys
        Inherits MELRADEXServiceBase
        Public Shared ReadOnly Property Cert As X509Certificate2
            Get
                Return ServerCert
            End Get
        End Property
        Public Shared ReadOnly Property PrivateKey As String
            Get
                Return ServerCertPrivateKey
            End Get
        End Property
    End Class

    ' The agent starts with a configured certificate that the machine store doesn't hold (003 SPIComService.OnStart):
    ' it gets a warning to log, not an exception, and the services run without a server certificate or key.
    <Fact>
    Public Sub ConfiguredCertificateMissingFromTheStoreGivesAWarningAndNoServerKey()
        Dim Base As New MELRADEXBase("MELRADEX", MELRADEXBase.ProductIds.MELRADEX, "1.0.0.0", "1.0.0.0")
        Dim Subject As String = "CN=Missing " & Guid.NewGuid().ToString("N")

        Dim Ex As MELRADEXException = MELRADEXServiceBase.FindOrCreateCert(Base, X509FindType.FindBySubjectDistinguishedName, Subject)

        Assert.NotNull(Ex)
        Assert.Equal(MELRADEXBase.EventSeverity.Warning, Ex.EventSeverity)
        Assert.Contains("Failed to find encryption certificate", Ex.Message)
        Assert.Contains(Subject, Ex.Message)
        Assert.Null(HostKeys.Cert)
        Assert.Equal("", HostKeys.PrivateKey)
    End Sub

End Class
