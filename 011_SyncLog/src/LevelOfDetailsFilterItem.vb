' Holds display text and an EventSeverity value for a detail-level filter, raising PropertyChanged
' on each set so that bound controls refresh.
Imports LandaRia
Imports System.ComponentModel
Namespace SyncLog
Public Class LevelOfDetailsFilterItem
	Implements INotifyPropertyChanged
	Implements IEquatable(Of LevelOfDetailsFilterItem)
	Private m_DisplayText As String
	Property DisplayText As String
		Get
			Return m_DisplayText
		End Get
		Set(value As String)
			m_DisplayText = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayText"))
		End Set
	End Property

	Private m_Value As MELRADEXBase.EventSeverity
	Property Value As MELRADEXBase.EventSeverity
		Get
			Return m_Value
		End Get
		Set(value As MELRADEXBase.EventSeverity)
			m_Value = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
		End Set
	End Property

	''' <summary>
	''' Two items are equal when their Value matches, whatever their DisplayText; this is the
	''' IEquatable overload, not an override of Object.Equals.
	''' </summary>
	Public Overloads Function Equals(other As LevelOfDetailsFilterItem) As Boolean Implements IEquatable(Of LevelOfDetailsFilterItem).Equals
		Dim result As Boolean = False
		If other.Value = Value Then result = True
		Return result
	End Function

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
