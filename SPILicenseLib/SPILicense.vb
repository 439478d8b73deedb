Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports LandaRia

''' <summary>
''' The product licence check. It stays in force: a licence is only granted from a licence text
''' whose signature this library verifies, and it holds no key to verify one with, so every licence
''' text is refused and every product reports no licence (no seats, no activation). The temporary
''' licence that the library writes itself only keeps activation requests, which grant nothing.
''' </summary>
Partial Public Class SPILicense
    Implements IDisposable

    <Flags()>
    Public Enum Activations_Flags
        None = 0
        Is_Server = 1
        spaTempLicense = 2
        spaTrialLicense = 4
        spaAutoActivate = 8
        CoreProductOnly = 16
        DemoOnly = 32
        kNeedLicense = 64
        kNeedActivation = 128
        kNeedWhiteList = 256
    End Enum

    <Flags()>
    Public Enum LicenseOptions
        None = 0
        kMachLicNoExpire = 1
    End Enum

    ''' <summary>
    ''' One machine that uses a licence: its names, activation and counts.
    ''' </summary>
    <DataContract()>
    Public Class SPI_ActiveMachine
        <DataMember(Order:=1)> Public Property ActivationId As Guid
        <DataMember(Order:=2)> Public Property ComputerName As String
        <DataMember(Order:=3)> Public Property SID As String
        <DataMember(Order:=4)> Public Property NICMAC As String
        <DataMember(Order:=5)> Public Property Flags As Activations_Flags
        <DataMember(Order:=6)> Public Property Expiration As DateTime
        <DataMember(Order:=7)> Public Property IsLicensed As Boolean
        <DataMember(Order:=8)> Public Property ServerCount As Integer
        <DataMember(Order:=9)> Public Property WorkstationCount As Integer
        <DataMember(Order:=10)> Public Property FromTempLicense As Boolean
        <DataMember(Order:=11)> Public Property FromPrimaryLicense As Boolean
        <DataMember(Order:=12)> Public Property Limit1 As Long
        <DataMember(Order:=13)> Public Property Limit1Current As Long

        ''' <summary>The key of the machine in a summary's ActiveMachines: its computer name.</summary>
        Public ReadOnly Property Key As String
            Get
                Return If(ComputerName, "").ToUpperInvariant()
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("{0} (SID={1}, Flags={2}, Expiration={3:u}, Licensed={4})", ComputerName, SID, Flags, Expiration, IsLicensed)
        End Function
    End Class

    ''' <summary>
    ''' What the licence grants for one product, and what is in use. With no verified licence every
    ''' count is 0.
    ''' </summary>
    Public Class SPI_LicenseSummary
        Public Property Servers As Integer
        Public Property Workstations As Integer
        Public Property TrialServers As Integer
        Public Property TrialWrksta As Integer
        Public Property TempServers As Integer
        Public Property TempWorkstations As Integer
        Public Property UsedServers As Integer
        Public Property UsedWrksta As Integer
        Public Property UsedUndetermined As Integer
        Public Property TempActivationDays As Integer
        Public Property Expiration As DateTime = MELRADEXBase.DBDateZero
        Public Property LicOptions As LicenseOptions
        Public Property ActivationRequired As Boolean
        Public Property UpdatePending As Boolean
        Public Property Limit1Total As Long
        Public Property Limit1TotalCurrent As Long
        Public Property ActiveMachines As Dictionary(Of String, SPI_ActiveMachine)

        ''' <summary>The active machine with this NIC MAC, SID or computer name, or Nothing.</summary>
        Public Function FindActiveMachine(NICMAC As String, SID As String, ComputerName As String) As SPI_ActiveMachine
            If ActiveMachines Is Nothing Then Return Nothing
            For Each m In ActiveMachines.Values
                If Len(NICMAC) > 0 AndAlso String.Equals(m.NICMAC, NICMAC, StringComparison.OrdinalIgnoreCase) Then Return m
            Next
            For Each m In ActiveMachines.Values
                If Len(SID) > 0 AndAlso String.Equals(m.SID, SID, StringComparison.OrdinalIgnoreCase) Then Return m
            Next
            For Each m In ActiveMachines.Values
                If Len(ComputerName) > 0 AndAlso String.Equals(m.ComputerName, ComputerName, StringComparison.OrdinalIgnoreCase) Then Return m
            Next
            Return Nothing
        End Function
    End Class

    Private Const TempRoot As String = "SPITempLicense"

    Private m_cSPI As MELRADEXBase
    Private ReadOnly m_Summaries As New Dictionary(Of MELRADEXBase.ProductIds, SPI_LicenseSummary)
    Private m_TempLicense As XElement

    Public Sub New(cSPI As MELRADEXBase)
        m_cSPI = cSPI
    End Sub

    Public ReadOnly Property LicenseSummaries As Dictionary(Of MELRADEXBase.ProductIds, SPI_LicenseSummary)
        Get
            Return m_Summaries
        End Get
    End Property

    ''' <summary>
    ''' The summary of a product. LicenseSummaries holds only the products a loaded licence names; any
    ''' other product gets an empty summary that is not added, so a lookup licenses nothing.
    ''' </summary>
    Public Function LicenseSummary(ProductId As MELRADEXBase.ProductIds) As SPI_LicenseSummary
        Dim lsum As SPI_LicenseSummary = Nothing
        If Not m_Summaries.TryGetValue(ProductId, lsum) Then lsum = New SPI_LicenseSummary()
        Return lsum
    End Function

    ''' <summary>The product of the program that made this object.</summary>
    Public ReadOnly Property PrimaryProductId As MELRADEXBase.ProductIds
        Get
            If m_cSPI Is Nothing Then Return MELRADEXBase.ProductIds.None
            Return m_cSPI.MELRADEX_ProductId
        End Get
    End Property

    ' The licensee and package come only from a verified licence: there is none.
    Public ReadOnly Property LicensedOrgId As Guid = Guid.Empty
    Public ReadOnly Property LicensedOrgName As String = ""
    Public ReadOnly Property LicensedGroupName As String = ""
    Public ReadOnly Property PackageCreateDate As DateTime = MELRADEXBase.DBDateZero

    ''' <summary>Products whose licence has seats and lets machines activate.</summary>
    Public ReadOnly Property ProductsAllowingActivation As List(Of MELRADEXBase.ProductIds)
        Get
            Return (From p In m_Summaries Where p.Value.ActivationRequired AndAlso p.Value.Servers + p.Value.Workstations > 0 Select p.Key).ToList()
        End Get
    End Property

    ''' <summary>Products whose licence lets machines activate, with or without seats left.</summary>
    Public ReadOnly Property AllProductsAllowingActivation As List(Of MELRADEXBase.ProductIds)
        Get
            Return (From p In m_Summaries Where p.Value.ActivationRequired Select p.Key).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Reads a licence text. A primary licence must carry a signature the library can verify; it
    ''' holds no key for that, so every primary licence is refused with an ApplicationException and no
    ''' product is licensed. A temporary licence (IsTemp) is the library's own activation record: its
    ''' machines are listed as needing activation, unlicensed.
    ''' </summary>
    Public Sub LoadLicenseString(LicenseText As String, IsTemp As Boolean)
        If Len(Trim(LicenseText)) = 0 Then Throw New ApplicationException("No licensing information is present. ")
        Dim Doc As XElement
        Try
            Doc = XElement.Parse(LicenseText.TrimStart(ChrW(&HFEFF)))
        Catch ex As Xml.XmlException
            Throw New ApplicationException("The licence is not readable: " & ex.Message, ex)
        End Try
        If Not IsTemp OrElse Doc.Name.LocalName <> TempRoot Then
            Throw New ApplicationException("The licence's signature cannot be verified; no product is licensed. ")
        End If
        m_TempLicense = Doc
        For Each m In Doc.Elements("Machine")
            Dim ProductId = CType(CInt(m.@Product), MELRADEXBase.ProductIds)
            If Not m_Summaries.ContainsKey(ProductId) Then m_Summaries.Add(ProductId, New SPI_LicenseSummary())
            Dim lsum = m_Summaries(ProductId)
            If lsum.ActiveMachines Is Nothing Then lsum.ActiveMachines = New Dictionary(Of String, SPI_ActiveMachine)(StringComparer.OrdinalIgnoreCase)
            Dim am As New SPI_ActiveMachine With {
                .ComputerName = m.@Name, .SID = m.@SID, .NICMAC = m.@NICMAC,
                .Flags = CType(CInt(m.@Flags), Activations_Flags) Or Activations_Flags.kNeedActivation,
                .ServerCount = CInt(m.@Servers), .WorkstationCount = CInt(m.@Workstations),
                .Expiration = MELRADEXBase.DBDateZero, .FromTempLicense = True, .IsLicensed = False}
            lsum.ActiveMachines(am.Key) = am
        Next
    End Sub

    ''' <summary>
    ''' Starts the temporary licence from the audit text the library wrote before, or empty.
    ''' </summary>
    Public Sub CreateTempLicenseDB(AuditXML As String)
        m_TempLicense = Nothing
        If Len(AuditXML) > 0 Then
            Try
                LoadLicenseString(AuditXML, True)
            Catch ex As ApplicationException
                ' An audit text in another form is not carried over.
            End Try
        End If
        If m_TempLicense Is Nothing Then m_TempLicense = New XElement(TempRoot, New XAttribute("Created", DateTime.UtcNow.ToString("o")))
    End Sub

    Public ReadOnly Property TempLicenseXML As String
        Get
            If m_TempLicense Is Nothing Then CreateTempLicenseDB("")
            Return m_TempLicense.ToString()
        End Get
    End Property

    ''' <summary>The verified primary licence text: none is ever held.</summary>
    Public Function PrimaryLicenseXML() As String
        Return ""
    End Function

    ''' <summary>Counts a product's use from its active machines (servers and workstations).</summary>
    Public Sub ComputeUsageFromActivations(ProductId As MELRADEXBase.ProductIds)
        Dim lsum = LicenseSummary(ProductId)
        lsum.UsedServers = 0
        lsum.UsedWrksta = 0
        If lsum.ActiveMachines Is Nothing Then Return
        For Each m In lsum.ActiveMachines.Values
            If m.ServerCount > 0 Then
                lsum.UsedServers += 1
            ElseIf m.WorkstationCount > 0 Then
                lsum.UsedWrksta += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the machines that wait for activation in the temporary licence. Activation needs a
    ''' licence the library can verify, so none is activated: NumActivated is 0, the primary licence
    ''' does not change (returns False), and UpdatedLicense tells whether the temporary one did.
    ''' </summary>
    Public Function SaveLicenseChanges(ByRef UpdatedLicense As Boolean, ByRef NumActivated As Integer, ByRef NumNeedActivation As Integer) As Boolean
        If m_TempLicense Is Nothing Then CreateTempLicenseDB("")
        Dim Before As String = m_TempLicense.ToString()
        m_TempLicense.Elements("Machine").Remove()
        NumActivated = 0
        NumNeedActivation = 0
        For Each p In m_Summaries
            p.Value.UpdatePending = False
            If p.Value.ActiveMachines Is Nothing Then Continue For
            For Each m In p.Value.ActiveMachines.Values
                If (m.Flags And Activations_Flags.kNeedActivation) = 0 OrElse Not m.FromTempLicense Then Continue For
                NumNeedActivation += 1
                m_TempLicense.Add(New XElement("Machine", New XAttribute("Product", CInt(p.Key)), New XAttribute("Name", If(m.ComputerName, "")),
                    New XAttribute("SID", If(m.SID, "")), New XAttribute("NICMAC", If(m.NICMAC, "")), New XAttribute("Flags", CInt(m.Flags)),
                    New XAttribute("Servers", m.ServerCount), New XAttribute("Workstations", m.WorkstationCount)))
            Next
        Next
        UpdatedLicense = m_TempLicense.ToString() <> Before
        Return False
    End Function

    ''' <summary>
    ''' Loads the licence files (names relative to the shared data folder of the product version).
    ''' The primary (or trial) licence is refused as LoadLicenseString tells.
    ''' </summary>
    Public Sub LoadLicenses(PermFile As String, TempFile As String, TrialPermFile As String, AuditFile As String)
        Dim Perm As String = LicensePath(PermFile)
        If Not File.Exists(Perm) Then Perm = LicensePath(TrialPermFile)
        If Not File.Exists(Perm) Then Throw New ApplicationException("No licensing information is present. ")
        Dim Temp As String = LicensePath(TempFile)
        CreateTempLicenseDB(If(File.Exists(AuditFile), File.ReadAllText(AuditFile), ""))
        If File.Exists(Temp) Then LoadLicenseString(File.ReadAllText(Temp), True)
        LoadLicenseString(File.ReadAllText(Perm), False)
    End Sub

    ''' <summary>
    ''' Takes a seat of the program's product for this computer; without one it throws.
    ''' </summary>
    Public Sub UseLicense()
        Dim lsum = LicenseSummary(PrimaryProductId)
        If lsum.Servers + lsum.Workstations + lsum.TrialServers + lsum.TrialWrksta <= 0 Then
            Throw New ApplicationException(String.Format("This computer is not licensed for product {0}. ", PrimaryProductId))
        End If
    End Sub

    ''' <summary>Writes the temporary licence to TempFile and the audit file; counts what is waiting.</summary>
    Public Sub SaveLicenseChangesToFile(PermFile As String, TempFile As String, AuditFile As String, ByRef ChangeCount As Integer, ByRef MessageCount As Integer)
        Dim Updated As Boolean
        Dim NumActivated As Integer
        SaveLicenseChanges(Updated, NumActivated, ChangeCount)
        MessageCount = 0
        If Not Updated Then Return
        File.WriteAllText(LicensePath(TempFile), TempLicenseXML, New Text.UTF8Encoding(True))
        File.WriteAllText(AuditFile, TempLicenseXML, New Text.UTF8Encoding(True))
    End Sub

    Private Function LicensePath(FileName As String) As String
        If Path.IsPathRooted(FileName) OrElse m_cSPI Is Nothing Then Return FileName
        Return Path.Combine(m_cSPI.SharedDataFolderForProductVersion, FileName)
    End Function

    ''' <summary>
    ''' Asks the vendor's update server for the latest version. That server cannot be reached from
    ''' this build, which is what the report says; PendingUpdate stays False.
    ''' </summary>
    Public Function ReportOnLatestVersion(ByRef PendingUpdate As Boolean, CurrentVersion As String, Optional Silent As Boolean = False) As String
        PendingUpdate = False
        Return String.Format("The update server cannot be reached, so the latest version is not known. This is version {0}.", CurrentVersion)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Summaries.Clear()
        m_TempLicense = Nothing
        m_cSPI = Nothing
    End Sub

End Class
