''' <summary>
''' The name of a computer as the programs show and compare it. LocalMachine is the computer the
''' program runs on: the scheduler, status and agent services compare ComputerNameUpper with the
''' upper-cased server names of the database, and messages show DisplayName.
''' </summary>
Public Class MachineName

    Private Shared ReadOnly m_LocalMachine As New MachineName(Environment.MachineName)

    Private ReadOnly m_ComputerName As String

    Public Sub New(ByVal ComputerName As String)
        m_ComputerName = ComputerName
    End Sub

    ''' <summary>
    ''' The computer this program runs on (its NetBIOS name, read once).
    ''' </summary>
    Public Shared ReadOnly Property LocalMachine() As MachineName
        Get
            Return m_LocalMachine
        End Get
    End Property

    Public ReadOnly Property ComputerName() As String
        Get
            Return m_ComputerName
        End Get
    End Property

    ''' <summary>
    ''' ComputerName in upper case, for comparisons with names that were upper-cased the same way.
    ''' </summary>
    Public ReadOnly Property ComputerNameUpper() As String
        Get
            Return m_ComputerName.ToUpperInvariant()
        End Get
    End Property

    ''' <summary>
    ''' The name shown in messages.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String
        Get
            Return m_ComputerName
        End Get
    End Property

End Class
