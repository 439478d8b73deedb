Imports System.Runtime.Serialization

''' <summary>
''' The product licence check. It stays in force: no key is made for it, and it reports no licence.
''' </summary>
Partial Public Class SPILicense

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

    ''' <summary>
    ''' One machine that uses a licence: its names, activation and counts.
    ''' </summary>
    <DataContract()>
    Public Class SPI_ActiveMachine
        <DataMember()> Public Property ActivationId As Guid
        <DataMember()> Public Property ComputerName As String
        <DataMember()> Public Property SID As String
        <DataMember()> Public Property NICMAC As String
        <DataMember()> Public Property Flags As Activations_Flags
        <DataMember()> Public Property Expiration As DateTime
        <DataMember()> Public Property IsLicensed As Boolean
        <DataMember()> Public Property ServerCount As Integer
        <DataMember()> Public Property WorkstationCount As Integer
        <DataMember()> Public Property FromTempLicense As Boolean
        <DataMember()> Public Property FromPrimaryLicense As Boolean

        Public Overrides Function ToString() As String
            Return String.Format("{0} (SID={1}, Flags={2}, Expiration={3:u}, Licensed={4})", ComputerName, SID, Flags, Expiration, IsLicensed)
        End Function
    End Class

End Class
