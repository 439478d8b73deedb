' One-way WPF value converter that turns a byte count into display text, showing zero as blank and
' handing every other count to cSPI.MELRADEX_ByteCountToString.
Imports System.Windows.Data
Imports System.Globalization

Imports SPICommonSource

Namespace SyncLog
Public Class ByteDisplayConverter : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Dim nBytes As Decimal = CDec(value)

      ' A zero count shows as an empty cell rather than a formatted size. This includes a null
      ' value, since CDec converts Nothing to 0.
      If nBytes = 0 Then
         Return ""
      End If

      Return cSPI.MELRADEX_ByteCountToString(nBytes)
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
