' Converts a stored user name to its display form and back through SPICrypto.Symmetric, calling
' TranslateFrom when reading and TranslateTo when writing, both with the argument 1. Nothing,
' empty or non-String input returns an empty string. Any exception is reported to
' g_WPFThemes.DebugNotify and also yields an empty string, so the binding receives no error.
Imports System.Globalization
Imports System.Windows.Data
Imports SPILicenseLib

Namespace SyncDesktop
Public Class ConvertUserName
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retval As Object = ""
        Try
            If value Is Nothing Then
                Return retval
            End If

            ' Length is an Integer used as a condition, so a zero-length string skips translation
            ' and keeps the empty result.
            If TypeOf value Is String AndAlso CStr(value).Length Then
                retval = SPICrypto.Symmetric.TranslateFrom(CStr(value), 1)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

        Return retval

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim retval As Object = ""
        Try
            If value Is Nothing Then
                Return retval
            End If

            If TypeOf value Is String AndAlso CStr(value).Length Then
                retval = SPICrypto.Symmetric.TranslateTo(CStr(value), 1)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try

        Return retval
    End Function
End Class
End Namespace
