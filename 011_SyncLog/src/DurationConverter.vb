' One-way WPF value converter that shows a numeric duration as text through
' cSPI.SPI_FormatDuration, with a zero duration shown blank.
Imports System.Windows.Data
Imports System.Globalization

Imports SPICommonSource

Namespace SyncLog
Public Class DurationConverter : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Dim dDuration As Double = CDbl(value)

      ' The comparison with 0.0 is exact, so only a true zero, or Nothing (which CDbl turns into
      ' 0), blanks the cell. Tiny nonzero durations still go to the formatter.
      If dDuration = 0.0 Then
         Return ""
      End If

      Return cSPI.SPI_FormatDuration(dDuration, True, True, False)
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
