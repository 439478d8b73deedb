' Describes one server record with the following parts: identity, enabled state, versions, network
' and storage settings, throughput limits, certificate lookup, license and product bits, and a
' change stamp. It also holds six related collections of agent configs, agent connections and root
' paths. The constructor and Clone both give every collection a fresh empty set, so a clone
' carries only the scalar values and no related entries. ToString builds a multi-line indented
' dump in which the register values appear only as present or omitted. In the same dump, numeric
' codes are cast to enums so they print as names.
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports ElvaVo.MFTEnums
Imports ElvaVo.SureSyncEnums

Public Class Server
    ''' <summary>Servers.ProductUse bits under the names the desktop's folder set uses.</summary>
    <Flags>
    Public Enum Servers_ProductUse As Integer
        SureSyncInstalled = ElvaVo.MFTEnums.ProductFlags.SureSync
        SureSyncAgent = ElvaVo.MFTEnums.ProductFlags.ComAgent
    End Enum

    ''' <summary>
    ''' Every collection starts empty rather than Nothing, so code can add to or enumerate any of
    ''' them on a new Server straight away.
    ''' </summary>
    Public Sub New()
        AgentConfigs = New HashSet(Of AgentConfig)
        AgentConnections = New HashSet(Of AgentConnection)
        AgentConnections1 = New HashSet(Of AgentConnection)
        AgentConnections2 = New HashSet(Of AgentConnection)
        RootPaths = New HashSet(Of RootPath)
        RootPaths1 = New HashSet(Of RootPath)
    End Sub

    Public Property ServerId As Int32
    Public Property ServerName As String

    Public Property IsEnabled As Boolean

    Public Property SV_Type As Int32
    Public Property VersionMajor As Int32
    Public Property VersionMinor As Int32
    Public Property Provider As String

    Public Property PriorityAdjust As Int16
    Public Property NetType As Int16
    Public Property NetSubType As Int32
    Public Property SV_Flags As Int32
    Public Property Security As String
    Public Property Security2 As Int32
    Public Property DateChecked As DateTime

    Public Property AgentReg1 As String
    Public Property AgentReg2 As String

    Public Property DBReg1 As String
    Public Property DBReg2 As String
    Public Property DomainName As String

    Public Property SID As String

    Public Property CertFindType As Int32
    Public Property CertMatchValue As String

    Public Property ClientId As String
    Public Property ServiceConfigFlags As Int32

    Public Property LicensedUse As Int32
    Public Property ProductUse As Int32

    Public Property MaxFileCopies As Int16
    Public Property MaxDiskBusy As Single

    Public Property SystemLimitBytesPerMS As Single

    Public Property SystemLimitPercentOfNet As Single
    Public Property AgentTracePath As String

    Public Property AgentOptions As Int32
    Public Property ServiceVersion As String

    Public Property StorageType As Int16
    Public Property StorageAccessName As String

    Public Property SendIPAddress As String

    Public Property HasScheduler As Boolean

    Public Property SchedBusyProcessId As Int32

    Public Property MonitorId As Int32

    Public Property TimeoutSeconds As Int16

    Public Property Flags As Int32

    Public Property AlterDate As DateTime
    Public Property AlterUser As String

    Public Overridable Property AgentConfigs As ICollection(Of AgentConfig)
    Public Overridable Property AgentConnections As ICollection(Of AgentConnection)
    Public Overridable Property AgentConnections1 As ICollection(Of AgentConnection)
    Public Overridable Property AgentConnections2 As ICollection(Of AgentConnection)
    Public Overridable Property RootPaths As ICollection(Of RootPath)
    Public Overridable Property RootPaths1 As ICollection(Of RootPath)

    Public Function Clone() As Server

        Dim cln As Server

        ' MemberwiseClone copies each field shallowly, so at this point the clone still holds the
        ' original's six collection instances.
        cln = CType(MemberwiseClone(), Server)
        ' Giving the clone all six new empty sets keeps additions to the clone from appearing on
        ' the original, which means the clone starts with no related agent configs, connections or
        ' root paths.
        cln.AgentConfigs = New HashSet(Of AgentConfig)
        cln.AgentConnections = New HashSet(Of AgentConnection)
        cln.AgentConnections1 = New HashSet(Of AgentConnection)
        cln.AgentConnections2 = New HashSet(Of AgentConnection)
        cln.RootPaths = New HashSet(Of RootPath)
        cln.RootPaths1 = New HashSet(Of RootPath)

        Return cln

    End Function    'Clone

    Public Overrides Function ToString() As String

        Dim sv As String
        ' 2048 is only the starting capacity, and the builder grows if the dump runs longer.
        Dim builder As StringBuilder = New StringBuilder(2048)

        builder.AppendFormat("Server ServerName={0}", ServerName)
        builder.AppendFormat(", ServerId={0:n0}", ServerId)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("IsEnabled={0}", IsEnabled)
        builder.AppendFormat(", HasScheduler={0}", HasScheduler)
        builder.AppendFormat(", ServiceVersion={0}", ServiceVersion)
        builder.AppendFormat(", VersionMajor={0}", VersionMajor)
        builder.AppendFormat(", VersionMinor={0}", VersionMinor)
        builder.AppendFormat(", DomainName={0}", DomainName)
        builder.AppendFormat(", SendIPAddress={0}", SendIPAddress)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        ' Both license and product ints are shown through ProductFlags, so values matching defined
        ' members print as names and other values print as numbers.
        builder.AppendFormat("LicensedUse={0}", CType(LicensedUse, ProductFlags))
        builder.AppendFormat(", ProductUse={0}", CType(ProductUse, ProductFlags))
        ' DateChecked uses the current culture's default date format, unlike AlterDate at the end,
        ' which is fixed to yyyy-MM-dd HH:mm:ss.
        builder.AppendFormat(", DateChecked={0}", DateChecked)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        ' n2 keeps two decimals, so a MaxDiskBusy of 0.5 prints as 0.50.
        builder.AppendFormat("MaxDiskBusy={0:n2}", MaxDiskBusy)
        builder.AppendFormat(", MaxFileCopies={0:n0}", MaxFileCopies)
        builder.AppendFormat(", TimeoutSeconds={0:n0}", TimeoutSeconds)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        ' n0 rounds the Single to a whole number with grouping, so 1234.6 prints as 1,235 under
        ' en-US.
        builder.AppendFormat("SystemLimitBytesPerMS={0:n0}", SystemLimitBytesPerMS)
        builder.AppendFormat(", SystemLimitPercentOfNet={0:n2}", SystemLimitPercentOfNet)
        builder.AppendFormat(", SchedBusyProcessId={0:n0}", SchedBusyProcessId)
        builder.AppendFormat(", MonitorId={0:n0}", MonitorId)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("ClientId={0}", ClientId)
        builder.AppendFormat(", NetSubType={0}", NetSubType)
        builder.AppendFormat(", NetType={0}", NetType)
        builder.AppendFormat(", Provider={0}", Provider)
        ' Lowercase hex follows a literal 0x prefix, so 255 prints as 0xff and 4096 as 0x1000.
        builder.AppendFormat(", SV_Flags=0x{0:x}", SV_Flags)
        builder.AppendFormat(", SV_Type={0}", SV_Type)
        builder.AppendFormat(", AgentTracePath={0}", AgentTracePath)
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        ' The int is cast to X509FindType and printed by name, so 0 shows as FindByThumbprint and
        ' 1 as FindBySubjectName.
        builder.AppendFormat("CertFindType={0}", CType(CertFindType, X509FindType))
        builder.AppendFormat(", CertMatchValue={0}", CertMatchValue)

        ' Len counts Nothing and an empty string alike as 0, so either prints (omitted), and none
        ' of the four register values is ever written out.
        sv = If(Len(AgentReg1) > 0, "(present)", "(omitted)")

        builder.AppendFormat(", AgentReg1={0}", sv)

        sv = If(Len(AgentReg2) > 0, "(present)", "(omitted)")

        builder.AppendFormat(", AgentReg2={0}", sv)

        sv = If(Len(DBReg1) > 0, "(present)", "(omitted)")

        builder.AppendFormat(", DBReg1={0}", sv)

        sv = If(Len(DBReg2) > 0, "(present)", "(omitted)")

        builder.AppendFormat(", DBReg2={0}", sv)

        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("StorageAccessName={0}", StorageAccessName)
        ' StorageType here, and Flags and ServiceConfigFlags below, are cast to their enums the
        ' same way, so the dump shows member names where values match and plain numbers otherwise.
        builder.AppendFormat(", StorageType={0}", CType(StorageType, StorageTypes))
        builder.AppendFormat(", Security={0}", Security)
        builder.AppendFormat(", Security2={0:n0}", Security2)
        builder.AppendFormat(", SID={0}", SID)

        builder.Append(Environment.NewLine)
        builder.Append("    ")
        builder.AppendFormat("AgentOptions={0}", AgentOptions)
        builder.AppendFormat(", PriorityAdjust={0:n0}", PriorityAdjust)
        builder.AppendFormat(", Flags={0}", CType(Flags, Server_Flags))
        builder.AppendFormat(", ServiceConfigFlags={0}", CType(ServiceConfigFlags, Server_ServiceConfigsFlags))
        builder.Append(Environment.NewLine)
        builder.Append("    ")
        ' The fixed pattern uses a 24-hour clock, so a change at 3:05:09 PM on the seventh of
        ' March of a year prints as yyyy-03-07 15:05:09.
        builder.AppendFormat("AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        builder.AppendFormat(", AlterUser={0}", AlterUser)

        Return builder.ToString

    End Function    'ToString

End Class 'Server
