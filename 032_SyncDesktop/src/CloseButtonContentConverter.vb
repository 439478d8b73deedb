' Turns a Boolean into the caption of a dismiss button. True yields "Cancel", while False, Nothing
' or a non-Boolean yields "Close".
Imports System.Globalization
Imports System.Windows.Data

Namespace SyncDesktop
Public Class CloseButtonContentConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retValue As Object = "Close"
        If Not value Is Nothing AndAlso TypeOf value Is Boolean AndAlso CType(value, Boolean) Then
            retValue = "Cancel"
        End If
        Return retValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Converting back is refused, so any binding that uses this converter must be one-way.
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
