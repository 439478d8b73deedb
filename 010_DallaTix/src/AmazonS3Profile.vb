''' <summary>
''' Holds the access key ID, private key and region name for an S3 account as plain read/write
''' properties; each setter stores its value unchecked.
''' </summary>
Public Class AmazonS3Profile

    '''ID used to authenticate the S3 Account
    Private _AccessKeyId As String
    Public Property AccessKeyId() As String
        Get
            Return _AccessKeyId
        End Get
        Set(ByVal value As String)
            _AccessKeyId = value
        End Set
    End Property

    '''Private key used to authenticate the S3 Account
    Private _AccessKey As String
    Public Property AccessKey() As String
        Get
            Return _AccessKey
        End Get
        Set(ByVal value As String)
            _AccessKey = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given; if it is never set, it stays Nothing.
    ''' </summary>
    Private _RegionName As String
    Public Property RegionName() As String
        Get
            Return _RegionName
        End Get
        Set(ByVal value As String)
            _RegionName = value
        End Set
    End Property
End Class
