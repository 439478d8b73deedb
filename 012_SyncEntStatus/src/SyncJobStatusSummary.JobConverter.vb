' Value converters for data binding. One turns a job type number into display text and back, one
' reports whether a value holds a non-empty string, and one looks up an icon resource by key. Each
' Convert works on the bound value alone and ignores the target type, parameter and culture.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports ElvaVo
Imports ElvaVo.MELRADEXEnums

#Region "Converters"
<ValueConversion(GetType(Integer), GetType(String))> _
Public Class JobTypeConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The bound value goes through CInt, so it must be numeric; any type other than the three
        ' listed gets a generic message.
        Dim jobType As SyncObjectTypes = CInt(value)
        Dim ReturnValue As String

        If jobType = SyncObjectTypes.Sync_Job Then
            ReturnValue = SPI_Msg(752)
        ElseIf jobType = SyncObjectTypes.Audit_Job Then
            ReturnValue = SPI_Msg(5504)
        ElseIf jobType = SyncObjectTypes.Status_Monitor Then
            ReturnValue = SPI_Msg(753)
        Else
            ReturnValue = SPI_Msg(1851)
        End If

        Return ReturnValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim jobTypeName As String = value.ToString
        ' Text matching none of the three messages falls back to Sync_Job, the initial value.
        Dim jobType As SyncObjectTypes = SyncObjectTypes.Sync_Job

        If jobTypeName = SPI_Msg(752) Then
            jobType = SyncObjectTypes.Sync_Job
        ElseIf jobTypeName = SPI_Msg(5504) Then
            jobType = SyncObjectTypes.Audit_Job
        ElseIf jobTypeName = SPI_Msg(753) Then
            jobType = SyncObjectTypes.Status_Monitor
        End If

        Return jobType
    End Function

End Class

<ValueConversion(GetType(Boolean), GetType(String))> _
Public Class HasStringConverter
    Implements IValueConverter

    'Return True if the value holds a string
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim ReturnVal As Boolean

        ' Nothing and an empty string both give False.
        ReturnVal = Not String.IsNullOrEmpty(value)

        Return ReturnVal
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim ReturnVal As String
        ' A single space stands for True so that converting it forward again gives True, while an
        ' empty string gives False.
        If value Then
            ReturnVal = " "
        Else
            ReturnVal = ""
        End If
        Return ReturnVal
    End Function

End Class

<ValueConversion(GetType(String), GetType(Viewbox))> _
Public Class IconImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Len returns zero for Nothing as well as an empty string, so neither triggers a resource
        ' lookup.
        If Len(value) = 0 Then Return Nothing
        ' The value is used as a key into the application resources, and the resource must be a
        ' Viewbox or the cast fails.
        Return CType(Application.Current.Resources(CStr(value)), System.Windows.Controls.Viewbox)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only: binding back through this converter throws.
        Throw New NotImplementedException()
    End Function
End Class
#End Region 'Converters
