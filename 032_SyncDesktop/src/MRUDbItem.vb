' Holds one entry of a recently-used database list, which is either a SQL Server entry (server,
' database and optional failover server) or a Jet file path. String setters trim their input. Most
' setters announce both their own property and DisplayText, so bound UI refreshes its label.
' DisplayText builds the label from whichever kind the item is, prefixed by its order number.
' Equality compares only the fields of the item's kind, ignoring case.
Imports System.ComponentModel
Imports SPICommonLib

Namespace SyncDesktop
Public Class MRUDbItem
    Implements INotifyPropertyChanged, IEquatable(Of MRUDbItem)

    Private m_MRUOrder As Integer = 0
    Private m_IsSeparator As Boolean = False
    Private m_IsSql As Boolean = False
    Private m_SqlServerName As String = ""
    Private m_SqlFailServer As String = ""
    Private m_SqlDbName As String = ""
    Private m_JetPath As String = ""
    ''' <summary>
    ''' Each instance gets its own "mrulist|" plus GUID value at construction. Equals does not
    ''' compare it, so two equal items still carry different values.
    ''' </summary>
    Private _MRUCommandParm As String = "mrulist|" & Guid.NewGuid.ToString()
    Private _Register1 As String = ""
    Private _Register2 As String = ""

    Public ReadOnly Property MRUCommandParm As String
        Get
            Return _MRUCommandParm
        End Get
    End Property

    Public Property JetPath As String
        Get
            Return m_JetPath
        End Get
        Set(value As String)
            ' Unlike the SQL setters, this one raises both notifications even when the trimmed
            ' value is unchanged.
            value = Trim(value)
            m_JetPath = value
            OnPropertyChanged("JetPath")
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Public Property IsSQL As Boolean
        Get
            Return m_IsSql
        End Get
        Set(value As Boolean)
            If m_IsSql <> value Then
                m_IsSql = value
                OnPropertyChanged("IsSQL")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Public Property SqlServerName As String
        Get
            Return m_SqlServerName
        End Get
        Set(value As String)
            value = Trim(value)
            ' The comparison runs after trimming, so setting " SRV " over "SRV" raises no event.
            If m_SqlServerName <> value Then
                m_SqlServerName = value
                OnPropertyChanged("SqlServerName")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Public Property SqlFailServer As String
        Get
            Return m_SqlFailServer
        End Get
        Set(value As String)
            value = Trim(value)
            If m_SqlFailServer <> value Then
                m_SqlFailServer = value
                OnPropertyChanged("SqlFailServer")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Register1 and Register2 raise no notifications and take no part in DisplayText or Equals.
    ''' </summary>
    Public Property Register1 As String
        Get
            Return _Register1
        End Get
        Set(value As String)
            _Register1 = value
        End Set
    End Property

    Public Property Register2 As String
        Get
            Return _Register2
        End Get
        Set(value As String)
            _Register2 = value
        End Set
    End Property

    Public Property SqlDbName As String
        Get
            Return m_SqlDbName
        End Get
        Set(value As String)
            value = Trim(value)
            If m_SqlDbName <> value Then
                m_SqlDbName = value
                OnPropertyChanged("SqlDbName")
                OnPropertyChanged("DisplayText")
            End If
        End Set
    End Property

    Public Property MRUOrder As Integer
        Get
            Return m_MRUOrder
        End Get
        Set(value As Integer)
            ' Only DisplayText is announced here, not MRUOrder itself.
            m_MRUOrder = value
            OnPropertyChanged("DisplayText")
        End Set
    End Property

    Public Property IsSeparator As Boolean
        Get
            Return m_IsSeparator
        End Get
        Set(value As Boolean)
            ' No notification is raised, and the value is not used by DisplayText or Equals.
            m_IsSeparator = value
        End Set
    End Property

    ''' <summary>
    ''' Example: SQL item with server SRV, database Sales, failover SRV2 and order 3 gives "3 -
    ''' [SRV(SRV2)] Sales". A Jet item with path data.mdb and order 0 gives just "data.mdb".
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Dim result As String
            Dim tmpName As String = m_JetPath
            If m_IsSql Then
                If Len(m_SqlFailServer) > 0 Then
                    ' Placeholder {2} comes before {1}, so the failover server appears in
                    ' parentheses inside the brackets, next to the main server.
                    tmpName = String.Format("[{0}({2})] {1}", m_SqlServerName, m_SqlDbName, m_SqlFailServer)
                Else
                    tmpName = String.Format("[{0}] {1}", m_SqlServerName, m_SqlDbName)
                End If

            End If

            ' An order of zero means no number prefix.
            If MRUOrder = 0 Then
                result = tmpName
            Else
                result = String.Format("{0} - {1}", MRUOrder, tmpName)
            End If
            Return result
        End Get
    End Property

    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Items of different kinds are never equal. SQL items compare server, database and failover
    ''' server in lowercase. Jet items compare only the path. Order, separator flag and registers
    ''' are ignored. Any exception, such as a NullReferenceException when other is Nothing, goes to
    ''' g_WPFThemes.DebugNotify and the result stays False.
    ''' </summary>
    Public Overloads Function Equals(other As MRUDbItem) As Boolean Implements System.IEquatable(Of MRUDbItem).Equals
        Dim tmpEquals As Boolean = False
        Try
            If other.IsSQL <> IsSQL Then
                Return False
            End If
            If IsSQL = True Then
                'compare for sql items
                If SqlServerName.ToLower <> other.SqlServerName.ToLower Then
                    Return False
                End If
                If SqlDbName.ToLower <> other.SqlDbName.ToLower Then
                    Return False
                End If
                If SqlFailServer.ToLower <> other.SqlFailServer.ToLower Then
                    Return False
                End If
            Else
                'we have a JetOle item - compare for that
                If JetPath.ToLower <> other.JetPath.ToLower Then
                    Return False
                End If
            End If
            ' Reached only when every comparison for the item's kind has matched.
            tmpEquals = True
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

        Return tmpEquals
    End Function
End Class
End Namespace
