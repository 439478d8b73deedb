''' <summary>
''' Carries the settings of one FTP connection profile as plain properties: host and port, security
''' and TLS options, client certificate, proxy, SSH fingerprint, congestion control, two flag words
''' and a stamp of who last altered it and when. The only logic is ToString, which renders the
''' profile as multi-line text, with connection, certificate, proxy, TLS, further options and
''' bookkeeping values each on their own indented line.
''' </summary>
Public Class FtpProfile
    Public Property FtpProfileID As Integer
    Public Property ProfileName As String
    Public Property ConnectionType As Integer
    Public Property HostName As String
    Public Property Port As Integer
    Public Property FtpSecurity As Integer
    Public Property ProxyType As Integer
    Public Property ProxyName As String
    Public Property ProxyPort As Integer
    Public Property ProxyUserName As String
    Public Property ProxyPassword As String
    Public Property ProxyBypass As String
    Public Property Passive As Boolean
    Public Property CertificatePath As String
    Public Property CertificatePassword As String
    Public Property CertificateStoreLocation As Integer
    Public Property CertificateStoreName As Integer
    Public Property TlsProtocols As Integer
    Public Property TlsCipherSuites As Integer
    Public Property UseClearCommandChannel As Boolean
    Public Property SSHFingerPrint As String
    Public Property CertificateHash As String
    Public Property ClientIdentifier As String
    Public Property LocalWorkingDirectory As String
    Public Property CongestionControlStrategy As Integer
    Public Property CongestionControlAggression As Integer
    Public Property Flags As Integer
    Public Property Flags2 As Integer
    Public Property AlterDate As Date
    Public Property AlterUser As String

    ''' <summary>
    ''' Each group after the first starts with a newline and four spaces, so one profile yields six
    ''' lines of text; the 2048 passed to the StringBuilder is only its starting capacity, and it
    ''' grows when values are longer.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim l_String As New System.Text.StringBuilder(2048)
        l_String.AppendFormat("FtpProfile FtpProfileId={0}, ProfileName={1}", FtpProfileID, ProfileName)
        l_String.AppendFormat(", ConnectionType={0}", ConnectionType)
        l_String.AppendFormat(", HostName={0}", HostName)
        l_String.AppendFormat(", Port={0:n0}", Port)
        l_String.AppendFormat(", Passive={0}", Passive)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")

        ' The {0:x} format writes the value in lowercase hexadecimal, so 26 appears as 1a;
        ' TlsCipherSuites below is written the same way.
        l_String.AppendFormat("FtpSecurity={0:x}", FtpSecurity)
        l_String.AppendFormat(", CertificatePath={0}", CertificatePath)
        ' The password itself never enters the text: Len returns 0 for Nothing as well as for an
        ' empty string, so both give "(omitted)" and any other value gives "(present)".
        l_String.AppendFormat(", CertificatePassword={0}", IIf(Len(CertificatePassword) > 0, "(present)", "(omitted)"))
        l_String.AppendFormat(", CertificateStoreLocation={0:n0}", CertificateStoreLocation)
        l_String.AppendFormat(", CertificateStoreName={0:n0}", CertificateStoreName)
        l_String.AppendFormat(", CertificateHash={0}", CertificateHash)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        l_String.AppendFormat("ProxyType={0:n0}", ProxyType)
        l_String.AppendFormat(", ProxyName={0}", ProxyName)
        l_String.AppendFormat(", ProxyPort={0:n0}", ProxyPort)
        l_String.AppendFormat(", ProxyPassword={0}", IIf(Len(ProxyPassword) > 0, "(present)", "(omitted)"))
        l_String.AppendFormat(", ProxyBypass={0}", ProxyBypass)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        l_String.AppendFormat("TlsProtocols={0}", TlsProtocols)
        l_String.AppendFormat(", TlsCipherSuites={0:x}", TlsCipherSuites)
        l_String.AppendFormat(", UseClearCommandChannel={0}", UseClearCommandChannel)
        l_String.AppendFormat(", SSHFingerPrint={0}", SSHFingerPrint)
        ' Casting Flags to the enum prints the name of a matching member instead of the raw
        ' integer, while values that match no member still print as a number.
        l_String.AppendFormat(", Flags={0}", CType(Flags, ZendaTec.MELRADEXFtpProperties.MELRADEXFtpProperties_Flags))

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")

        l_String.AppendFormat("Flags2={0}", Flags2)
        l_String.AppendFormat(", CongestionControlAggression={0}", CongestionControlAggression)
        l_String.AppendFormat(", CongestionControlStrategy={0}", CongestionControlStrategy)
        l_String.AppendFormat(", ClientIdentifier={0}", ClientIdentifier)
        l_String.AppendFormat(", LocalWorkingDirectory={0}", LocalWorkingDirectory)

        l_String.Append(Environment.NewLine)
        l_String.Append("    ")
        ' AlterDate is written only to whole seconds, with no milliseconds.
        l_String.AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        l_String.AppendFormat(", AlterUser={0}", AlterUser)

        Return l_String.ToString
    End Function
End Class ' FtpProfile
