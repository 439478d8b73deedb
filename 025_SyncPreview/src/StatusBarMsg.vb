' Carries the status texts a view displays as bindable strings: a general message, a file list
' message, action counts and a busy indicator message. Each setter compares first, then stores the
' value and raises PropertyChanged only when it differs. Repeated assignments of the same text
' therefore cause no refresh.
Imports System.ComponentModel
Namespace SyncPreview
Public Class StatusBarMsg
    Implements INotifyPropertyChanged
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Starts as an empty string, so a bound view shows blank text until a message is set.
    ''' </summary>
    Private m_StatusMsg As String = ""
    Public Property StatusMsg() As String
        Get
            Return m_StatusMsg
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing as equal to "". Assigning Nothing while the
            ' message is still "" neither stores it nor raises the event.
            If (m_StatusMsg <> value) Then
                m_StatusMsg = value
                OnPropertyChanged("StatusMsg")
            End If
        End Set
    End Property

    Private m_FileListStatusMsg As String = ""
    Public Property FileListStatusMsg() As String
        Get
            Return m_FileListStatusMsg
        End Get
        Set(ByVal value As String)
            If (m_FileListStatusMsg <> value) Then
                m_FileListStatusMsg = value
                OnPropertyChanged("FileListStatusMsg")
            End If
        End Set
    End Property

    Private m_ActionCounts As String = ""
    Public Property ActionCounts() As String
        Get
            Return m_ActionCounts
        End Get
        Set(ByVal value As String)
            If (m_ActionCounts <> value) Then
                m_ActionCounts = value
                OnPropertyChanged("ActionCounts")
            End If
        End Set
    End Property

    Private m_BusyIndicatorMessage As String = ""
    Public Property BusyIndicatorMessage() As String
        Get
            Return m_BusyIndicatorMessage
        End Get
        Set(ByVal value As String)
            ' The busy message follows the same compare-then-notify rule as the other three
            ' properties.
            If (m_BusyIndicatorMessage <> value) Then
                m_BusyIndicatorMessage = value
                OnPropertyChanged("BusyIndicatorMessage")
            End If
        End Set
    End Property
End Class
End Namespace
