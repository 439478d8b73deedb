' One-way WPF value converter that looks a schedule id up in the shared g_ScheduleNameDictionary
' and shows its ScheduleName, or an empty string when there is none.
Imports System.Windows.Data
Imports System.Globalization

Imports SPICommonSource

Namespace SyncLog
Public Class ScheduleIdConverter : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Dim nScheduleID As Integer = CInt(value)

      ' Only -1 and 0 are skipped as meaning no schedule. Other negative ids are still looked up
      ' and show blank only if they are absent from the dictionary.
      If nScheduleID = -1 OrElse nScheduleID = 0 Then
         Return ""
      End If

      Dim oSch As ScheduleNameListItem = Nothing
      If g_ScheduleNameDictionary.TryGetValue(nScheduleID, oSch) Then
         Return oSch.ScheduleName
      End If

      Return ""
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
