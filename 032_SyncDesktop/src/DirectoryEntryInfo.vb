Imports System.Collections.ObjectModel
Imports System.ComponentModel
Namespace SyncDesktop
''' <summary>
''' One node or one account in the ActiveDirectoryHelper lists: the local machine, the "Domains"
''' placeholder and its domains (tree), or a user/group found in the selected source (checked list).
''' </summary>
Public Class DirectoryEntryInfo
    Implements INotifyPropertyChanged

    Public Enum DeschemaType
        other
        computer
        domain
        dummy
    End Enum

    Public Sub New(Owner As ActiveDirectoryHelper)
        m_Owner = Owner
    End Sub

    Public Property Name As String = ""
    Public Property FullName As String = ""
    Public Property Description As String = ""
    Public Property SID As String = ""
    Public Property DomainName As String = ""
    Public Property SchemaType As DeschemaType = DeschemaType.other

    Public ReadOnly Property Children As ObservableCollection(Of DirectoryEntryInfo)
        Get
            Return m_Children
        End Get
    End Property

    Public Property IsLoadOnDemandEnabled As Boolean
        Get
            Return m_IsLoadOnDemandEnabled
        End Get
        Set(value As Boolean)
            If value = m_IsLoadOnDemandEnabled Then Return
            m_IsLoadOnDemandEnabled = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsLoadOnDemandEnabled"))
        End Set
    End Property

    ''' <summary>
    ''' Checking an account changes the owner's count of selected users and groups.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return m_IsChecked
        End Get
        Set(value As Boolean)
            If value = m_IsChecked Then Return
            m_IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
            If m_Owner IsNot Nothing Then m_Owner.CheckedChanged()
        End Set
    End Property

    ''' <summary>
    ''' The account as DOMAIN\Name; a name typed with its domain already holds it.
    ''' </summary>
    Public Function NameWithDomain() As String
        If String.IsNullOrEmpty(DomainName) OrElse Name.Contains("\") Then Return Name
        Return DomainName & "\" & Name
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Private m_Owner As ActiveDirectoryHelper
    Private m_Children As New ObservableCollection(Of DirectoryEntryInfo)
    Private m_IsLoadOnDemandEnabled As Boolean
    Private m_IsChecked As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
