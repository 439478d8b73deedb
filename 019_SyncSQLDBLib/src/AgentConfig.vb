Imports LandaRia
Imports ElvaVo
Imports System.Text

''' <summary> 
''' Configure how an agent accepts incoming connections.
''' </summary>
<CLSCompliant(False)> _
Public Class AgentConfig

    Public Sub New()
        ' The set starts empty so callers can add connections without a null check.
        AgentConnections = New HashSet(Of AgentConnection)
    End Sub

#Region " normal Properties "

    ''' <summary> Unique Identifier </summary> 
    Public Overloads Property AgentConfigId As Guid
    Public Overloads Property AgentId As Integer
    ''' <summary> 
    ''' PortNumber.
    ''' TCP Port, Send Port for UDP (TCP only if BindingType= 2 or 9 or 10)
    ''' </summary>
    ''' <value>tcp</value> 
    Public Overloads Property PortNumber As Integer
    ''' <summary> see BindingTypes </summary> 
    Public Overloads Property BindingType As Integer
    ''' <summary> see EncryptionTypes </summary> 
    Public Overloads Property EncryptionType As Integer
    ''' <summary> Listen Access Name or Router Access Name</summary> 
    ''' <value>tcp</value> 
    Public Overloads Property ListenAccessName As String
    ''' <summary> see AgentConfig_Flags </summary> 
    Public Overloads Property Flags As Integer
    ''' <summary> UTC </summary> 
    Public Overloads Property AlterDate As Date
    Public Overloads Property AlterUser As String

#End Region

#Region " Navigation Properties "

    Public Overridable Property AgentConnections() As ICollection(Of AgentConnection)
    Public Overridable Property Server As Server

#End Region

#Region " NotMapped Properties "

    ''' <summary>Duplicate an AgentConfig object but not the expansion or navigation properties</summary>
    ''' <remarks>CloneVB doesn't seem to handle EF Proxy objects
    ''' So I implemented my own that gives a field by field copy of what is needed
    ''' NOTE: If a new column is added, make sure and update this function
    ''' </remarks>
    ''' <returns></returns>
    Public Function Clone() As AgentConfig
        ' A plain object gets a copy of each scalar column, so a new scalar column must be
        ' added here; navigation properties are reset below.
        Dim theClone As New AgentConfig With {
            .AgentConfigId = AgentConfigId,
            .AgentId = AgentId,
            .PortNumber = PortNumber,
            .BindingType = BindingType,
            .EncryptionType = EncryptionType,
            .ListenAccessName = ListenAccessName,
            .Flags = Flags,
            .AlterDate = AlterDate,
            .AlterUser = AlterUser
        }
        ' A fresh empty set keeps the clone from sharing the original's collection, so adding
        ' to one does not change the other.
        theClone.AgentConnections = New HashSet(Of AgentConnection)
        ' The clone carries no related Server record.
        theClone.Server = Nothing
        Return theClone
    End Function

    ''' <summary> Display Only </summary> 
    ''' <value> tcp, http, https, pipes, msmq or udp</value> 
    Public ReadOnly Property BindingTypeShortName As String
        Get
            ' Any value not listed, such as 0 or 14, falls to Case Else and shows "Binding
            ' Type Not Set".
            Select Case BindingType
                Case 2, 9, 10
                    Return "TCP"
                Case 3, 5, 7, 11, 12, 13
                    Return "HTTP"
                Case 4, 6
                    Return "HTTPS"
                Case 1
                    Return "Named Pipes"
                Case 8
                    Return "MSMQ"
                Case 15
                    Return "UDP"
                Case Else
                    Return "Binding Type Not Set"
            End Select
        End Get
    End Property

    ''' <summary> Display Only </summary> 
    Public ReadOnly Property DisplayName As String
        Get
            Dim dispName As String = ""
            If (Flags And MFTEnums.AgentConfig_Flags.UseForConfiguration) <> 0 Then
                dispName &= "(Config) "
            End If
            ' Binding type 1 shows neither port nor encryption. For BindingType 2 and port
            ' 55506 the text is "TCP, Port=55506, " followed by the encryption short name.
            If BindingType = 1 Then
                dispName &= $"{BindingTypeShortName} (Within same machine only)"
            Else
                dispName &= $"{BindingTypeShortName}, Port={PortNumber}, {ValriRiaLib.ConnectionConfig.EncryptionShortName(CType(EncryptionType, MFTEnums.EncryptionTypes))}"
            End If
            Return dispName
        End Get
    End Property

    ''' <summary> Display Only </summary>
    ''' <value>eg: "TCP Port 55506"</value> 
    Public ReadOnly Property DisplayPort As String
        Get
            ' Unlike BindingTypeShortName, only 7 and 15 change the label. Every other binding
            ' type, including 0, shows as TCP.
            Dim connTypeStr As String = "TCP"
            If BindingType = 7 Then
                connTypeStr = "HTTP"
            ElseIf BindingType = 15 Then
                connTypeStr = "UDP"
            End If
            Dim portNumStr As String = $"{connTypeStr} Port {PortNumber}"
            ' A null or empty name gives the port text alone. Otherwise the result looks like
            ' "name - TCP Port 55506".
            If String.IsNullOrEmpty(ListenAccessName) Then
                Return portNumStr
            Else
                Return ListenAccessName & " - " & portNumStr
            End If
        End Get
    End Property

#End Region

#Region "Overrides"
    Public Overrides Function ToString() As String
        Dim str As New StringBuilder(2048)
        str.Append($"AgentConfig AgentConfigId={AgentConfigId}")
        str.Append($", AgentId={AgentId:n0}")
        str.Append($", ListenAccessName={ListenAccessName}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        ' An integer with no matching enum member prints as its number.
        str.Append($"BindingType={CType(BindingType, MFTEnums.BindingTypes)}")
        str.Append($", PortNumber={PortNumber}")
        str.Append($", EncryptionType={CType(EncryptionType, MFTEnums.EncryptionTypes)}")
        str.Append($", Flags={CType(Flags, MFTEnums.AgentConfig_Flags)}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        ' AlterDate is printed as stored, with no local-time conversion.
        str.Append($"AlterDate={AlterDate:yyyy-MM-dd HH:mm:ss}")
        str.Append($", AlterUser={AlterUser}")
        Return str.ToString
    End Function

#End Region

End Class
