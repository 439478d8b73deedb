' Holds one root path entry for data binding: its path text, a Guid identifier, a checked flag and
' a position index. Each setter stores the value and then raises PropertyChanged with the public
' property name. The setters notify even when the value is unchanged, so reassigning the same
' value still refreshes bound views.
Imports System.ComponentModel

Namespace SyncPreview
Public Class RootPathItem
    Implements INotifyPropertyChanged
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setting values before any binding
    ''' exists is harmless.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private m_RootPath As String = ""
    Public Property RootPath() As String
        Get
            Return m_RootPath
        End Get
        Set(ByVal value As String)
            m_RootPath = value
            OnPropertyChanged("RootPath")
        End Set
    End Property

    Private m_RootPathId As Guid
    Public Property RootPathId() As Guid
        Get
            Return m_RootPathId
        End Get
        Set(ByVal value As Guid)
            m_RootPathId = value
            OnPropertyChanged("RootPathId")
        End Set
    End Property

    Private m_CheckedState As Boolean = False
    Public Property CheckedState() As Boolean
        Get
            Return m_CheckedState
        End Get
        Set(ByVal value As Boolean)
            m_CheckedState = value
            OnPropertyChanged("CheckedState")
        End Set
    End Property

    Private m_CollIndex As Integer = 0
    Public Property RootPathIndex() As Integer
        Get
            Return m_CollIndex
        End Get
        Set(ByVal value As Integer)
            ' The value is kept in m_CollIndex but announced as RootPathIndex, because bindings
            ' listen for the property name, not the field name.
            m_CollIndex = value
            OnPropertyChanged("RootPathIndex")
        End Set
    End Property
End Class
End Namespace
