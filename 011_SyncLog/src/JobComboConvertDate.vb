' One-way WPF value converter that shows a date in local time inside parentheses, or nothing for
' the DBDateZero placeholder.
Imports System.Windows.Data
Imports System.Globalization
Imports LandaRia.MELRADEXBase
Namespace SyncLog
Public Class JobComboConvertDate : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Dim dt As Date = CDate(value)

      ' The check runs before the conversion to local time, so a stored value must equal the
      ' sentinel exactly to be hidden.
      If dt = DBDateZero Then
         Return ""
      End If

      ' ToLocalTime treats a Date whose Kind is Unspecified as UTC. The "g" pattern is the short
      ' date plus short time of the current thread culture, not of the culture argument.
      Return String.Format("({0:g})", dt.ToLocalTime)
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
