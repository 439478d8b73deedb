' One-way WPF value converter that turns a relation id into its RelationName through the shared
' g_JobNameDictionary. It shows an empty string for any id that is not positive or not found in
' the dictionary.
Imports System.Windows.Data
Imports System.Globalization

Imports SPICommonSource

Namespace SyncLog
Public Class RelationIdConverter : Implements IValueConverter
   Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
      Dim nRelationId As Integer = CInt(value)

      ' The function's return variable is set to empty first, so each early Exit Function returns
      ' "".
      Convert = ""
      If nRelationId <= 0 Then
         Exit Function
      End If

      Dim oJob As JobNameListItem = Nothing
      If Not g_JobNameDictionary.TryGetValue(nRelationId, oJob) Then
         Convert = ""
         Exit Function
      End If

      Convert = oJob.RelationName
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
