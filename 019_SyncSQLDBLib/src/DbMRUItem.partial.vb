''' <summary>
''' Holds one most-recently-used database entry (instance, failover partner, database, position and
''' last access) in a form that UI binding can watch through INotifyPropertyChanged. The instance
''' name, failover partner, database name, Ordinal and LastAccess setters compare with the stored
''' value and raise PropertyChanged only on a real change. DBConfigId, Register1, Register2 and
''' SqlOnlyForHub store the value without raising the event. DisplayName has no field of its own: it
''' is rebuilt from ToString, so the instance and database setters also announce DisplayName to make
''' bound views read it again.
''' </summary>
Public Class DbMRUItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _DBConfigId As Guid
    Public Property DBConfigId As Guid
        Get
            Return _DBConfigId
        End Get
        Set(value As Guid)
            _DBConfigId = value
        End Set
    End Property

    ''' <summary>
    ''' Built on each read from DBConfigId in the Guid's default hyphenated form, e.g.
    ''' "mrulist|0f8fad5b-d9cb-469f-a165-70867728950e".
    ''' </summary>
    Public ReadOnly Property MRUCommandParm As String
        Get
            Dim cmd As String = String.Format("mrulist|{0}", DBConfigId)
            Return cmd
        End Get
    End Property

    Private _SQLInstanceName As String = ""
    Public Property SQLInstanceName As String
        Get
            Return _SQLInstanceName
        End Get
        Set(value As String)
            ' VB string <> treats Nothing as equal to "", so assigning Nothing while the field is
            ' "" keeps "" and raises nothing.
            If value <> _SQLInstanceName Then
                _SQLInstanceName = value
                OnPropertyChanged("SQLInstanceName")
                OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    Private _SQLFailoverPartner As String = ""
    Public Property SQLFailoverPartner As String
        Get
            Return _SQLFailoverPartner
        End Get
        Set(value As String)
            If value <> _SQLFailoverPartner Then
                _SQLFailoverPartner = value
                OnPropertyChanged("SQLFailoverPartner")
            End If
        End Set
    End Property

    Private _DatabaseName As String = ""
    Public Property DatabaseName As String
        Get
            Return _DatabaseName
        End Get
        Set(value As String)
            If (value <> _DatabaseName) Then
                _DatabaseName = value
                OnPropertyChanged("DatabaseName")
                OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same text as ToString, e.g. instance "SRV1\SQL" and database "Sales" give "Database:
    ''' SRV1\SQL Sales"; an empty instance leaves a double space.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            Return ToString()
        End Get
    End Property

    Private _Register1 As String
    Public Property Register1 As String
        Get
            Return _Register1
        End Get
        Set(value As String)
            _Register1 = value
        End Set
    End Property

    Private _Register2 As String
    Public Property Register2 As String
        Get
            Return _Register2
        End Get
        Set(value As String)
            _Register2 = value
        End Set
    End Property

    Private _SqlOnlyForHub As Boolean
    Public Property SqlOnlyForHub As Boolean
        Get
            Return _SqlOnlyForHub
        End Get
        Set(value As Boolean)
            _SqlOnlyForHub = value
        End Set
    End Property

    Private _Ordinal As Integer
    Public Property Ordinal As Integer
        Get
            Return _Ordinal
        End Get
        Set(value As Integer)
            If value <> _Ordinal Then
                _Ordinal = value
                OnPropertyChanged("Ordinal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at LandaRia.MELRADEXBase.DBDateZero rather than DateTime.MinValue, so the first real
    ''' assignment counts as a change.
    ''' </summary>
    Private _LastAccess As DateTime = LandaRia.MELRADEXBase.DBDateZero
    Public Property LastAccess As DateTime
        Get
            Return _LastAccess
        End Get
        Set(value As DateTime)
            If value <> _LastAccess Then
                _LastAccess = value
                OnPropertyChanged("LastAccess")
            End If
        End Set
    End Property
#Region "Notify Property Change"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public so other code can raise a notification for any name; with no subscribers RaiseEvent
    ''' does nothing.
    ''' </summary>
    Public Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return String.Format("Database: {0} {1}", SQLInstanceName, DatabaseName)
    End Function
End Class
