''' <summary>
''' A network adapter of an agent (AgentAdapters table).
''' </summary>
Public Class AgentAdapter
    Public Property AgentAdapterId As Guid
    Public Property AgentId As Integer
    Public Property AdapterName As String
    Public Property AdapterId As String
    ''' <summary> see System.Net.NetworkInformation.NetworkInterfaceType </summary>
    Public Property NetworkInterfaceType As Integer
    Public Property Flags As Integer
    ''' <summary> UTC </summary>
    Public Property AlterDate As Date
    Public Property AlterUser As String

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(512)
        sb.AppendFormat("AgentAdapter AgentAdapterId={0}", AgentAdapterId)
        sb.AppendFormat(", AgentId={0:n0}", AgentId)
        sb.AppendFormat(", AdapterName={0}", AdapterName)
        sb.AppendFormat(", AdapterId={0}", AdapterId)
        sb.AppendFormat(", NetworkInterfaceType={0}", CType(NetworkInterfaceType, System.Net.NetworkInformation.NetworkInterfaceType))
        sb.AppendFormat(", Flags=0x{0:x}", Flags)
        sb.AppendFormat(", AlterDate={0:yyyy-MM-dd HH:mm:ss}", AlterDate)
        sb.AppendFormat(", AlterUser={0}", AlterUser)
        Return sb.ToString
    End Function
End Class
