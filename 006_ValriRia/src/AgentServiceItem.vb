''' <summary>
''' One other computer's agent service configuration, as listed in the window's Servers collection.
''' </summary>
Public Class AgentServiceItem

    Public ReadOnly Property ServiceConfig As ValriRiaLib.ServiceConfig

    Public Sub New(Config As ValriRiaLib.ServiceConfig)
        ServiceConfig = Config
    End Sub

End Class
