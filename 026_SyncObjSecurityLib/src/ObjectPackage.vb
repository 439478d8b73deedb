''' <summary>
''' The compression an object package asks for on a connection. AgentConnections.Compression holds
''' the level (the desktop writes 5 for compressed transmissions); Disabled (0) sends data as it is.
''' </summary>
Public Class ObjectPackage
    Public Enum CompressionRequestedType As Byte
        Disabled = 0
    End Enum
End Class
