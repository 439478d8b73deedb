' Multi-value WPF converter that joins a root from values(0) and a path from values(1) into one
' display string, putting the root in brackets in front when there is one.
Imports System.Windows.Data
Imports System.Globalization
Namespace SyncLog
Public Class PathConverter
   Implements IMultiValueConverter
   Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
      ' If either binding is still unset, the converter shows nothing rather than half a path.
      If values(0) Is System.Windows.DependencyProperty.UnsetValue OrElse values(1) Is System.Windows.DependencyProperty.UnsetValue Then
         Return ""
      End If

      ' A null root or path counts as an empty string.
      Dim sRoot As String = If(CType(values(0), String), "")
      Dim sPath As String = If(CType(values(1), String), "")

      ' For example, root "Backup" and path "Docs\a.txt" give "[Backup] Docs\a.txt", while an
      ' empty root gives just "Docs\a.txt".
      If Len(sRoot) > 0 Then
         Return String.Format("[{0}] {1}", sRoot, sPath)
      Else
         Return sPath
      End If
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
