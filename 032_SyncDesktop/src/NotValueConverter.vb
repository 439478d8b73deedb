' Inverts a Boolean for one-way bindings, so True becomes False and False becomes True. Nothing or
' any non-Boolean yields False rather than True. ConvertBack is not supported and throws.
Imports System.Globalization
Imports System.Windows.Data

Namespace SyncDesktop
Public Class NotValueConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retValue As Object = False
        If Not value Is Nothing AndAlso TypeOf value Is Boolean Then
            retValue = Not CType(value, Boolean)
        End If
        Return retValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
