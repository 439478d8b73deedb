Imports ElvaVo
Imports LandaRia
Imports System.Text

''' <summary>
''' Defines a connection to a remote agent.
''' </summary>
<CLSCompliant(False)>
Public Class AgentConnection

#Region " normal Properties "

    ''' <summary> Unique Identifier </summary> 
    Public Overloads Property ConnectionId As Guid
    Public Overloads Property SourceAgentId As Integer
    Public Overloads Property DestAgentId As Integer
    Public Overloads Property RoutingAgentId As Integer
    ''' <summary> FK - The local AgentConfig for this connection </summary> 
    Public Overloads Property AgentConfigId As Guid
    Public Overloads Property AccessName As String
    Public Overloads Property BestBytesPerMS As Single
    Public Overloads Property Compression As Byte
    Public Overloads Property Latency As Single
    Public Overloads Property LimitPercentOfNet As Single
    Public Overloads Property LimitBytesPerMS As Single
    Public Overloads Property PerformanceTestDate As Date
    Public Overloads Property Priority As Byte
    ''' <summary> Blank for auto default adapter choice, else ip address for adapter to use </summary> 
    Public Overloads Property SendIPAddress As String
    ''' <summary> Seconds, 0=default timeout, 1-600, 0=No Timeout</summary> 
    Public Overloads Property TimeoutSeconds As Short
    Public Overloads Property Flags As Integer
    ''' <summary> UTC </summary> 
    Public Overloads Property AlterDate As Date
    Public Overloads Property AlterUser As String

#End Region

#Region " Navigation Properties "

    Public Overridable Property AgentConfig() As AgentConfig
    Public Overridable Property Server() As Server
    ''' <summary>The agent requesting the start of the session  </summary>
    Public Overridable Property Server1 As Server
    ''' <summary>The agent responding to the request for a new session </summary>
    Public Overridable Property Server2 As Server

#End Region

#Region " NotMapped Properties "

    ''' <summary>Duplicate an AgentConnection object but not the expansion or navigation properties</summary>
    ''' <remarks>CloneVB doesn't seem to handle EF Proxy objects
    ''' So I implemented my own that gives a field by field copy of what is needed
    ''' NOTE: If a new column is added, make sure and update this function
    ''' </remarks>
    ''' <returns></returns>
    Public Function Clone() As AgentConnection
        ' MemberwiseClone copies every scalar column. The four navigation properties are then
        ' cleared so the copy holds no related records.
        Dim theClone As AgentConnection = DirectCast(MemberwiseClone(), AgentConnection)
        theClone.AgentConfig = Nothing
        theClone.Server = Nothing
        theClone.Server1 = Nothing
        theClone.Server2 = Nothing
        Return theClone
    End Function

#End Region

#Region "Overrides"
    Public Overrides Function ToString() As String
        Dim str As New StringBuilder(2048)
        ' The output is five lines, with continuation lines indented by four spaces.
        str.Append($"AgentConnection ConnectionId={ConnectionId}, AgentConfigId={AgentConfigId}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"SourceAgentId={SourceAgentId:n0}")
        str.Append($", DestAgentId={DestAgentId:n0}")
        str.Append($", RoutingAgentId={RoutingAgentId:n0}")
        str.Append($", AccessName={AccessName:n0}")
        str.Append($", SendIPAddress={SendIPAddress}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"Priority={Priority}")
        str.Append($", Compression={Compression}")
        ' ToLocalTime treats a value of unspecified kind as UTC. Only this date is converted;
        ' AlterDate below is printed as stored.
        str.Append($", PerformanceTestDate.ToLocalTime={PerformanceTestDate.ToLocalTime:yyyy-MM-dd HH:mm:ss}")
        ' Latency keeps three decimals, so 12.3456 prints as 12.346.
        str.Append($", Latency={Latency:n3}")
        str.Append($", BestBytesPerMS={BestBytesPerMS:n0}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"LimitPercentOfNet={LimitPercentOfNet:n2}")
        str.Append($", LimitBytesPerMS={LimitBytesPerMS:n0}")
        str.Append($", TimeoutSeconds={TimeoutSeconds:n0}")
        ' An integer with no matching enum member prints as its number.
        str.Append($", Flags={CType(Flags, MFTEnums.AgentConnnection_Flags)}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"AlterDate={AlterDate:yyyy-MM-dd HH:mm:ss}")
        str.Append($", AlterUser={AlterUser}")
        Return str.ToString
    End Function

#End Region

End Class
