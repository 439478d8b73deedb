' Maps a Boolean binding source to an automation ToggleState and back, so a two-state toggle can
' bind to a Boolean property. Only a boxed True becomes On. Nothing, False or any non-Boolean
' becomes Off.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Automation

Namespace SyncDesktop
Public Class CheckStateConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim state As Object = ToggleState.Off
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            state = ToggleState.On
        End If
        Return state
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim checkState As Object = False
        ' A value that is not a ToggleState, or is Indeterminate, matches no case and leaves the
        ' default False.
        If TypeOf value Is ToggleState Then
            Dim currentState As ToggleState = CType(value, ToggleState)
            Select Case currentState
                Case ToggleState.Off
                    checkState = False

                Case ToggleState.On
                    checkState = True
            End Select
        End If
        Return checkState
    End Function
End Class
End Namespace
