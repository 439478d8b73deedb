Imports System.Globalization
Imports System.Windows

Namespace Resources.Value_Converters

    ''' <summary>
    ''' A number shown with thousands separators ("1234567" as "1,234,567"); back to a number
    ''' without them.
    ''' </summary>
    Public Class CommaConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If TypeOf value Is String Then Return value
            Return String.Format(culture, "{0:n0}", value)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim Number As Decimal
            If Not Decimal.TryParse(CStr(value), NumberStyles.Number, culture, Number) Then Return DependencyProperty.UnsetValue
            Dim ToType = If(Nullable.GetUnderlyingType(targetType), targetType)
            Return If(ToType Is GetType(Object) OrElse ToType Is GetType(String), CObj(Number.ToString(culture)), System.Convert.ChangeType(Number, ToType, culture))
        End Function
    End Class

    ''' <summary>
    ''' Small conversions chosen by ConverterParameter: "Not" negates a Boolean, "Visibility"
    ''' shows a true or non-empty value and collapses the rest; any other parameter gives the text.
    ''' </summary>
    Public Class MiscConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Select Case CStr(parameter)
                Case "Not"
                    Return Not CBool(value)
                Case "Visibility"
                    Dim Shown = If(TypeOf value Is Boolean, CBool(value), value IsNot Nothing AndAlso Len(value.ToString) > 0)
                    Return If(Shown, Visibility.Visible, Visibility.Collapsed)
                Case Else
                    Return If(value Is Nothing, "", System.Convert.ToString(value, culture))
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Select Case CStr(parameter)
                Case "Not"
                    Return Not CBool(value)
                Case "Visibility"
                    Return CType(value, Visibility) = Visibility.Visible
                Case Else
                    Return value
            End Select
        End Function
    End Class

End Namespace
