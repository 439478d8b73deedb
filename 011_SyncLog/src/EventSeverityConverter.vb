' One-way WPF value converter that maps an EventSeverity value to a message text looked up with
' SPI_Msg, using one message number per severity.
Imports System.Windows.Data
Imports System.Globalization

Imports LandaRia.MELRADEXBase
Imports SPICommonSource

Namespace SyncLog
Public Class EventSeverityConverter : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      ' Seven severities have a text here. Any other value, such as nsAction or nsActionCat,
      ' reaches Case Else and shows as an empty string. CType throws if the bound value cannot
      ' convert to EventSeverity.
      Select Case CType(value, EventSeverity) 
      Case EventSeverity.nsVerbose
         Return SPI_Msg(5387)
         
      Case EventSeverity.nsInformation
         Return SPI_Msg(5388)

      Case EventSeverity.nsWarn
         Return SPI_Msg(5389)

      Case EventSeverity.nsNoAction
         Return SPI_Msg(5390)

      Case EventSeverity.nsIncomplete
         Return SPI_Msg(5391)

      Case EventSeverity.nsError
         Return SPI_Msg(5392)

      Case EventSeverity.nsFatal
         Return SPI_Msg(5393)

      Case Else
         Return ""
      End Select

   End Function

   ''' <summary>
   ''' Only display is supported, so any binding that uses this converter must be one-way.
   ''' </summary>
   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
