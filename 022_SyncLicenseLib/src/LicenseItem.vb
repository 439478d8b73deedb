Imports System.ComponentModel
Imports LandaRia.MELRADEXBase

''' <summary>
''' One row of the licence grid in LicenseForm. The cells are preformatted strings (a cell may be blank);
''' each property raises PropertyChanged under its XAML binding path.
''' </summary>
Public Class LicenseItem : Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_ProductId As ProductIds
    Private m_ProductName As String
    Private m_Expiration As String = ""
    Private m_Servers As String
    Private m_TrialServers As String
    Private m_UsedServers As String
    Private m_WorkStations As String
    Private m_TrialWorkStations As String
    Private m_UsedWorkStations As String
    Private m_UsedUndetermined As String
    Private m_BytesLeft As String
    Private m_DisplayAlertIcon As Boolean

    Public Property ProductId As ProductIds
        Get
            Return m_ProductId
        End Get
        Set(value As ProductIds)
            m_ProductId = value
            OnPropertyChanged(NameOf(ProductId))
        End Set
    End Property

    Public Property ProductName As String
        Get
            Return m_ProductName
        End Get
        Set(value As String)
            m_ProductName = value
            OnPropertyChanged(NameOf(ProductName))
        End Set
    End Property

    Public Property Expiration As String
        Get
            Return m_Expiration
        End Get
        Set(value As String)
            m_Expiration = value
            OnPropertyChanged(NameOf(Expiration))
        End Set
    End Property

    Public Property Servers As String
        Get
            Return m_Servers
        End Get
        Set(value As String)
            m_Servers = value
            OnPropertyChanged(NameOf(Servers))
        End Set
    End Property

    Public Property TrialServers As String
        Get
            Return m_TrialServers
        End Get
        Set(value As String)
            m_TrialServers = value
            OnPropertyChanged(NameOf(TrialServers))
        End Set
    End Property

    Public Property UsedServers As String
        Get
            Return m_UsedServers
        End Get
        Set(value As String)
            m_UsedServers = value
            OnPropertyChanged(NameOf(UsedServers))
        End Set
    End Property

    Public Property WorkStations As String
        Get
            Return m_WorkStations
        End Get
        Set(value As String)
            m_WorkStations = value
            OnPropertyChanged(NameOf(WorkStations))
        End Set
    End Property

    Public Property TrialWorkStations As String
        Get
            Return m_TrialWorkStations
        End Get
        Set(value As String)
            m_TrialWorkStations = value
            OnPropertyChanged(NameOf(TrialWorkStations))
        End Set
    End Property

    Public Property UsedWorkStations As String
        Get
            Return m_UsedWorkStations
        End Get
        Set(value As String)
            m_UsedWorkStations = value
            OnPropertyChanged(NameOf(UsedWorkStations))
        End Set
    End Property

    Public Property UsedUndetermined As String
        Get
            Return m_UsedUndetermined
        End Get
        Set(value As String)
            m_UsedUndetermined = value
            OnPropertyChanged(NameOf(UsedUndetermined))
        End Set
    End Property

    Public Property BytesLeft As String
        Get
            Return m_BytesLeft
        End Get
        Set(value As String)
            m_BytesLeft = value
            OnPropertyChanged(NameOf(BytesLeft))
        End Set
    End Property

    Public Property DisplayAlertIcon As Boolean
        Get
            Return m_DisplayAlertIcon
        End Get
        Set(value As Boolean)
            m_DisplayAlertIcon = value
            OnPropertyChanged(NameOf(DisplayAlertIcon))
        End Set
    End Property

    Private Sub OnPropertyChanged(PropName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))
    End Sub

End Class
