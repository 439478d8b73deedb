' Holds one alert row for a WPF grid. It carries identifying and hidden fields, visible text
' fields, and two editable flags, RetryEvent and IsResolved, whose setters raise PropertyChanged
' only when the value actually changes. Read-only properties derive display values from the stored
' fields: a label for the alert type, whether the retry control shows, whether the resolved
' checkbox is editable, and that checkbox's tooltip. The derived properties raise no notification
' of their own, so they reflect later changes to their inputs only when a binding re-reads them.
Imports System.ComponentModel
Imports LandaRia
Imports ElvaVo.MFTEnums

Public Class AlertGridItem
    Implements INotifyPropertyChanged
    'KEY FIELD
    Public Property AlertId As Integer
    'Non-Visible Columns
    Public Property MFTAlertId As Guid
    Public Property AlertType As AlertFilter_FilterTypes
    ''' <summary>
    ''' Maps each listed alert type to a display label, so SerialNumber appears as "License" and
    ''' MachineId as "Machine Id". Any value not listed falls to Case Else and shows an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property AlertTypeText As String
        Get
            Select Case AlertType
                Case AlertFilter_FilterTypes.Login
                    Return "Login"
                Case AlertFilter_FilterTypes.Complete
                    Return "Completion"
                Case AlertFilter_FilterTypes.Deadline
                    Return "Deadline"
                Case AlertFilter_FilterTypes.Exception
                    Return "Exception"
                Case AlertFilter_FilterTypes.Failure
                    Return "Failure"
                Case AlertFilter_FilterTypes.MachineId
                    Return "Machine Id"
                Case AlertFilter_FilterTypes.MultiChange
                    Return "Multi-Change"
                Case AlertFilter_FilterTypes.Offline
                    Return "Offline"
                Case AlertFilter_FilterTypes.Restore
                    Return "Restore"
                Case AlertFilter_FilterTypes.RootFilePathDisabled
                    Return "Root Path Disabled"
                Case AlertFilter_FilterTypes.RootFilePathEnabled
                    Return "Root Path Enabled"
                Case AlertFilter_FilterTypes.RuleSetAltered
                    Return "Rule Set Altered"
                Case AlertFilter_FilterTypes.RuleSetDeleted
                    Return "Rule Set Deleted"
                Case AlertFilter_FilterTypes.RuleSetDisabled
                    Return "Rule Set Disabled"
                Case AlertFilter_FilterTypes.RuleSetEnabled
                    Return "Rule Set Enabled"
                Case AlertFilter_FilterTypes.ScheduleStarted
                    Return "Schedule Started"
                Case AlertFilter_FilterTypes.SerialNumber
                    Return "License"
                Case AlertFilter_FilterTypes.Warning
                    Return "Warning"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    Public Property DBGUID As Guid
    Public Property RuleSetId As Guid
    Public Property ScheduleId As Integer
    Public Property RelationId As Integer
    'Visible Columns
    Public Property DisplayPath As String
    Public Property FileName As String
    Public Property Message As String
    Public Property ResolvedByUser As String
    Public Property ServerName As String
    Public Property ScheduleName As String
    Public Property EventCategory As MELRADEXBase.EventCategory
    Public Property EventSeverity As MELRADEXBase.EventSeverity
    Public Property IsResolvedOriginal As Boolean
    Public Property EventTimeLocal As DateTime
    Private _RetryEvent As Boolean
    Public Property RetryEvent As Boolean
        Set(value As Boolean)
            ' Comparing before assigning means setting the same value again raises no event, so
            ' bound controls are not refreshed for nothing.
            If Not value = _RetryEvent Then
                _RetryEvent = value
                OnPropertyChanged("RetryEvent")
            End If
        End Set
        Get
            Return _RetryEvent
        End Get
    End Property
    Private _IsResolved As Boolean
    Public Property IsResolved As Boolean
        Set(value As Boolean)
            ' Same guard as RetryEvent: only a real change of the flag notifies listeners.
            If Not value = _IsResolved Then
                _IsResolved = value
                OnPropertyChanged("IsResolved")
            End If
        End Set
        Get
            Return _IsResolved
        End Get
    End Property
    'READ ONLY Properties
    Public ReadOnly Property RetryEventVisibility As Windows.Visibility
        Get
            ' Three conditions must all hold: a non-empty FileName (Len of Nothing is 0, so a null
            ' name collapses), a link through RelationId above 0 or a non-empty RuleSetId, and
            ' either a non-Offline alert type or an Offline one whose category is
            ' NetworkMachineOffline. For example, an Offline alert with FileName "a.txt" and
            ' RelationId 3 but another category returns Collapsed.
            If Len(FileName) > 0 AndAlso (RelationId > 0 OrElse RuleSetId <> Guid.Empty) AndAlso
                    (AlertType <> AlertFilter_FilterTypes.Offline OrElse EventCategory = MELRADEXBase.EventCategory.NetworkMachineOffline) Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property
    Public ReadOnly Property IsResolvedEnabled As Boolean
        Get
            ' Depends on IsResolvedOriginal rather than IsResolved, so only alerts not already
            ' resolved when the row was built stay editable, and ticking the box afterwards does
            ' not lock it.
            Return Not IsResolvedOriginal
        End Get
    End Property
    Public ReadOnly Property IsResolvedTooltip As String
        Get
            Dim tooltip As String = "Checked indicates no action is needed by the system. "
            ' The resolver note is appended only for a non-empty name; otherwise the tooltip is
            ' just the base sentence.
            If Len(ResolvedByUser) > 0 Then tooltip &= "Resolved by: " & ResolvedByUser
            Return tooltip
        End Get
    End Property
    'INotifyPropertyChanged Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Public, so code outside the class can also announce changes to any property by name. Me is
    ''' passed as the sender.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
