Namespace SyncDesktop.EnvironmentControls
''' <summary>
''' Environment values the views bind to, e.g. {Binding Environment.ComputerName,
''' Source={x:Static EnvVariables.LocalMachine}}.
''' </summary>
Public Class EnvVariables
    Private Shared ReadOnly m_LocalMachine As New EnvVariables(SPIStdBaseWLib.MachineName.LocalMachine)

    Private ReadOnly m_Environment As SPIStdBaseWLib.MachineName

    Public Sub New(Machine As SPIStdBaseWLib.MachineName)
        m_Environment = Machine
    End Sub

    ''' <summary>
    ''' The computer the desktop runs on.
    ''' </summary>
    Public Shared ReadOnly Property LocalMachine As EnvVariables
        Get
            Return m_LocalMachine
        End Get
    End Property

    ''' <summary>
    ''' The machine's names (ComputerName ...).
    ''' </summary>
    Public ReadOnly Property Environment As SPIStdBaseWLib.MachineName
        Get
            Return m_Environment
        End Get
    End Property
End Class
End Namespace
