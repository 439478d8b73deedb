' Multi-value WPF converter that picks the icon for a log row. values(0) is the event severity and
' values(1) is the event category. The result is a Viewbox taken by key from the application
' resources, or Nothing when no icon applies. All problem severities share one alert icon,
' nsAction has its own icon, and nsActionCat picks an icon by category.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Imports LandaRia.MELRADEXBase

Namespace SyncLog
Public Class JobLogImageConverter
   Implements IMultiValueConverter
   Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

      ' An unset value means the binding has not resolved yet. Returning Nothing leaves the cell
      ' without an icon instead of failing the cast below.
      If values(0) Is System.Windows.DependencyProperty.UnsetValue Then
         Return Nothing
      End If

      Select Case CType(values(0), EventSeverity)
      Case EventSeverity.nsWarn, EventSeverity.nsNoAction, 
           EventSeverity.nsIncomplete, EventSeverity.nsError,
           EventSeverity.nsFatal
         Return CType(Application.Current.Resources("AlertIcon"), Controls.Viewbox)

      Case EventSeverity.nsAction
         Return CType(Application.Current.Resources("ActionExceptionIcon"), Controls.Viewbox)

      Case EventSeverity.nsActionCat
         ' The category is only read for nsActionCat rows, so values(1) may be unset on other rows
         ' without harm.
         If values(1) Is System.Windows.DependencyProperty.UnsetValue Then
            Return Nothing
         End If

         ' The category arrives as a Short and is compared with EventCategory members. A category
         ' that is not listed here falls out of both Select blocks.
         Select Case CType(values(1), Short)
         Case EventCategory.nsAdd
            Return CType(Application.Current.Resources("ActionAddIcon"), Controls.Viewbox)
         Case EventCategory.nsReplace
            Return CType(Application.Current.Resources("ActionReplaceIcon"), Controls.Viewbox)
         Case EventCategory.nsDelete
            Return CType(Application.Current.Resources("ActionDeleteIcon"), Controls.Viewbox)
         Case EventCategory.nsAlter
            Return CType(Application.Current.Resources("ActionAlterIcon"), Controls.Viewbox)
         Case EventCategory.nsAddToArchive
            Return CType(Application.Current.Resources("ActionArchiveAddIcon"), Controls.Viewbox)
         Case EventCategory.nsDeleteFromArchive
            Return CType(Application.Current.Resources("ActionArchiveDeleteIcon"), Controls.Viewbox)
         Case EventCategory.nsAlterInArchive
            Return CType(Application.Current.Resources("ActionArchiveAlterIcon"), Controls.Viewbox)
         End Select

      End Select

      ' Reached for nsVerbose, nsInformation and any unlisted category, so those rows get no icon.
      Return Nothing
   End Function

   Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
      Throw New NotSupportedException()
   End Function
End Class
End Namespace
