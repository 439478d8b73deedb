Option Explicit On
Option Strict On
Imports LandaRia.MELRADEXBase
Imports LandaRia.MELRADEXFileIO
Imports LandaRia.MELRADEXSettings

''' <summary>
''' Provides the framework for using external storage facilities,
''' such as Amazon S3 and Azure Blob Storage; by using the 
''' inherited classes available through this library instead of 
''' strictly using the SDKs available through Microsoft and 
''' Amazon.
''' </summary>
Public Class AzureStorageAccountProfile
    ''' <summary>Kinds of storage account (values of AccountType).</summary>
    Public Enum AccountTypes
        BlobStorage = 0
    End Enum
    Public Property AccountType As Integer
    Public Property AccountName As String
    Public Property AccessName As String
    Public Property Reg1 As String
    Public Property Reg2 As String

    Public Overrides Function ToString() As String
        Dim G As New System.Text.StringBuilder(4096)
        G.AppendFormat("AzureStorageAccountProfile AccountName={0}", AccountName)
        G.AppendFormat(", AccessName={0}", AccessName)
        G.Append(Environment.NewLine)
        G.AppendFormat("    AccountType={0}", AccountType)
        ' Only the first two characters of each key are printed, so the summary never holds a
        ' whole key. Left returns an empty string for Nothing and the whole value when shorter
        ' than two.
        G.AppendFormat(", Reg1={0}", Left(Reg1, 2))
        G.AppendFormat(", Reg2={0}", Left(Reg2, 2))
        ToString = G.ToString
    End Function
End Class

Public MustInherit Class StorageObject
    ''' <summary>
    ''' Protected so that only derived classes can construct one.
    ''' </summary>
    Protected Sub New()
    End Sub
End Class
