Imports LandaRia
Imports ElvaVo
Imports System.Text

''' <summary> 
''' Alert Definition table.
''' Definition used to send an alert message to a smtp email address.
''' </summary>
<CLSCompliant(False)> _
Public Class AlertDefn

    Public Sub New()
        ' The set starts empty so filters can be added without a null check.
        AlertFilters = New HashSet(Of AlertFilter)
    End Sub

#Region " Properties "

    Public Overloads Property AlertDefnId As Guid
    ''' <summary>Defines the name for this alert and is editable by the user </summary>
    Public Overloads Property AlertName As String
    ''' <summary>Defines the Alert Addresses that email will be sent to when this alert is trigered</summary>
    Public Overloads Property AlertAddresses As String
    ''' <summary>The Id of the SMTPProfile defining how the email should be sent</summary>
    Public Overloads Property SMTPProfileId As Guid
    ''' <summary>Flags See Enum for values</summary>
    Public Overloads Property Flags As Integer
    ''' <summary>The Date that this row was last altered</summary>
    Public Overloads Property AlterDate As DateTime
    ''' <summary>The User Who entered these changes in the database</summary>
    Public Overloads Property AlterUser As String

#End Region

#Region " Navigation Properties "
    ''' <summary> The SMTP Profile that controls how this email is sent </summary> 
    Public Overridable Property SmtpProfile() As SmtpProfile
    ''' <summary> Alert Filters related to this Alert Definition. Each Filter is processed against this Alert Definition.
    ''' If a filter matches then the defined alert is sent to the AlertAddresses.
    ''' </summary> 
    Public Overridable Property AlertFilters() As ICollection(Of AlertFilter)
#End Region

#Region "Overrides"

    ''' <summary>
    ''' Navigation properties are not printed, so the SMTP profile appears only as its Id.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As New StringBuilder(2048)
        str.Append($"AlertDefn AlertDefnId={AlertDefnId}, AlertName={AlertName}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        str.Append($"AlertAddresses={AlertAddresses}")
        str.Append($", SMTPProfileId={SMTPProfileId}")
        ' An integer with no matching enum member prints as its number.
        str.Append($", Flags={CType(Flags, MFTEnums.AlertDefn_Flags)}")
        str.Append(Environment.NewLine)
        str.Append("    ")
        ' AlterDate is printed as stored, with no local-time conversion.
        str.Append($"AlterDate={AlterDate:yyyy-MM-dd HH:mm:ss}")
        str.Append($", AlterUser={AlterUser}")
        Return str.ToString
    End Function

#End Region

End Class
