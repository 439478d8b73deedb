Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace SyncDesktop
''' <summary>
''' The SQL Server sign-in choices of the SQL property tabs. Options holds them as Key (the
''' MELRADEXEnums.SQL_DBAuthenticationCodes value as Integer) and Value (its name); the converter
''' turns a root path's SqlAuthorizationType into that key and back.
''' </summary>
Public Class DBAuthenticationOptionConverter
    Implements IValueConverter

    Private Shared ReadOnly m_Codes As SQL_DBAuthenticationCodes() = {
        SQL_DBAuthenticationCodes.UseWindowsAuthentication,
        SQL_DBAuthenticationCodes.UseSQLAuthentication,
        SQL_DBAuthenticationCodes.AuthWindowsAccount,
        SQL_DBAuthenticationCodes.PassThrough,
        SQL_DBAuthenticationCodes.TryNamedAuthentication}

    ''' <summary>
    ''' The choices as the enum values (lists bound straight to SqlAuthorizationType).
    ''' </summary>
    Public Shared Function AuthenticationCodes() As SQL_DBAuthenticationCodes()
        Return m_Codes
    End Function

    ''' <summary>
    ''' The choices keyed by their number, for lists that show Value and select by Key.
    ''' </summary>
    Public Shared Function Options() As Dictionary(Of Integer, String)
        Dim List As New Dictionary(Of Integer, String)
        For Each Code In m_Codes
            List.Add(CInt(Code), Code.ToString)
        Next
        Return List
    End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return CInt(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return SQL_DBAuthenticationCodes.NotApplicable
        Return CType(CInt(value), SQL_DBAuthenticationCodes)
    End Function
End Class

''' <summary>
''' Shows the user name and password fields of a SQL tab only for a sign-in that needs them:
''' Collapsed for the operating system's own sign-in (Windows authentication, pass-through, none).
''' </summary>
Public Class DBAuthToIsNotOSAuthConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Visibility.Collapsed
        Select Case CType(CInt(value), SQL_DBAuthenticationCodes)
            Case SQL_DBAuthenticationCodes.NotApplicable, SQL_DBAuthenticationCodes.UseWindowsAuthentication, SQL_DBAuthenticationCodes.PassThrough
                Return Visibility.Collapsed
            Case Else
                Return Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
