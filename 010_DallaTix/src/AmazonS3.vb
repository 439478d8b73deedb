Imports Amazon
Imports Amazon.S3
Imports Amazon.S3.Model
Imports ZendaTec
Imports LandaRia
Imports ElvaVo
Imports System.IO

''' <summary>
''' Amazon S3 storage for the file I/O service (033): one S3 client for one account, browse of
''' buckets and objects, reads as a stream, writes as a multipart upload of the parts written.
''' Written from 033's calls, after AzureBlobStorage beside it.
''' </summary>
Public Class AmazonS3
    Implements IDisposable

    Const ModuleName As String = "AmazonS3"
    ''' <summary>S3's smallest part (but the last) of a multipart upload.</summary>
    Const MinPartSize As Integer = 5 * 1024 * 1024

    Private ReadOnly cSPI As MELRADEXBase
    Private m_Client As AmazonS3Client
    Private m_UploadId As String
    Private m_Bucket As String
    Private m_Key As String
    Private m_PartBuffer As MemoryStream
    Private m_PartETags As New List(Of PartETag)
    Private m_WriteStream As MemoryStream
    Private m_WriteMetadata As Dictionary(Of String, String)
    Private m_ListRequest As ListObjectsV2Request

    Public Sub New(ByVal Profile As AmazonS3Profile, ByVal Common As MELRADEXBase)
        cSPI = Common
        Dim Region As RegionEndpoint = If(String.IsNullOrEmpty(Profile.RegionName), RegionEndpoint.USEast1, RegionEndpoint.GetBySystemName(Profile.RegionName))
        m_Client = New AmazonS3Client(Profile.AccessKeyId, Profile.AccessKey, Region)
    End Sub

    ''' <summary>True while a multipart upload is open (the file was larger than one part).</summary>
    Public ReadOnly Property IsMultiPartUpload As Boolean
        Get
            Return m_UploadId IsNot Nothing
        End Get
    End Property

    ''' <summary>True while a write is gathered in memory and sent whole at S3WriteComplete.</summary>
    Public ReadOnly Property WriteToMemoryStream As Boolean
        Get
            Return m_WriteStream IsNot Nothing
        End Get
    End Property

    ''' <summary>Object key for a file: "\Subfolder\FileName" with "/" separators, or the deep name form.</summary>
    Public Shared Function S3FilePath(ByVal ActnPath As ActionPath, ByVal Subfolder As String, ByVal FileName As String) As String
        Return AzureBlobStorage.BlobFileName(ActnPath, Subfolder, FileName).Replace("\", "/")
    End Function

    ''' <summary>
    ''' Opens a write. Files above one part go as a multipart upload fed by S3WritePart; smaller ones
    ''' are gathered in the returned memory stream. The attributes and dates travel as metadata.
    ''' </summary>
    Public Function S3WriteOpen(ByVal Bucket As String, ByVal ObjectName As String, ByVal Attributes As Integer,
                                ByVal ModificationDate As Date, ByVal CreateDate As Date, ByVal FileSize As Long) As Stream
        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".S3WriteOpen", MELRADEXBase.EnterExitTraceLevels.Normal)
            m_Bucket = Bucket
            m_Key = ObjectName
            m_WriteMetadata = New Dictionary(Of String, String) From {
                {"x-amz-meta-attributes", Attributes.ToString},
                {"x-amz-meta-modified", ModificationDate.ToUniversalTime.ToString("o")},
                {"x-amz-meta-created", CreateDate.ToUniversalTime.ToString("o")}}
            m_PartETags.Clear()
            m_WriteStream = New MemoryStream
            If FileSize > MinPartSize Then
                Dim Init As New InitiateMultipartUploadRequest With {.BucketName = Bucket, .Key = ObjectName}
                For Each kv In m_WriteMetadata
                    Init.Metadata.Add(kv.Key, kv.Value)
                Next
                m_UploadId = m_Client.InitiateMultipartUpload(Init).UploadId
                m_PartBuffer = New MemoryStream
            End If
            Return m_WriteStream
        Finally
            cSPI.MELRADEXExit(Method)
        End Try
    End Function

    ''' <summary>Adds bytes to the open multipart upload; a part goes out whenever one is full.</summary>
    Public Sub S3WritePart(ByVal Count As Integer, ByVal Buffer As Byte(), ByVal Offset As Integer)
        If Not IsMultiPartUpload Then Throw New InvalidOperationException("No multipart upload is open.")
        m_PartBuffer.Write(Buffer, Offset, Count)
        If m_PartBuffer.Length >= MinPartSize Then SendPart()
    End Sub

    Private Sub SendPart()
        If m_PartBuffer.Length = 0 AndAlso m_PartETags.Count > 0 Then Exit Sub
        m_PartBuffer.Position = 0
        Dim PartNumber As Integer = m_PartETags.Count + 1
        Dim Resp = m_Client.UploadPart(New UploadPartRequest With {.BucketName = m_Bucket, .Key = m_Key, .UploadId = m_UploadId,
                                                                 .PartNumber = PartNumber, .PartSize = m_PartBuffer.Length, .InputStream = m_PartBuffer})
        m_PartETags.Add(New PartETag(PartNumber, Resp.ETag))
        m_PartBuffer = New MemoryStream
    End Sub

    ''' <summary>Ends the write: the last part and the completion, or the gathered object in one put.</summary>
    Public Sub S3WriteComplete()
        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".S3WriteComplete", MELRADEXBase.EnterExitTraceLevels.Normal)
            If IsMultiPartUpload Then
                SendPart()
                Dim Done As New CompleteMultipartUploadRequest With {.BucketName = m_Bucket, .Key = m_Key, .UploadId = m_UploadId}
                Done.AddPartETags(m_PartETags)
                m_Client.CompleteMultipartUpload(Done)
            ElseIf m_WriteStream IsNot Nothing Then
                Dim Put As New PutObjectRequest With {.BucketName = m_Bucket, .Key = m_Key, .InputStream = New MemoryStream(m_WriteStream.ToArray)}
                For Each kv In m_WriteMetadata
                    Put.Metadata.Add(kv.Key, kv.Value)
                Next
                m_Client.PutObject(Put)
            End If
        Finally
            ResetWrite()
            cSPI.MELRADEXExit(Method)
        End Try
    End Sub

    ''' <summary>Drops the open upload; S3 discards the parts sent.</summary>
    Public Sub S3AbortUpload()
        Try
            If IsMultiPartUpload Then m_Client.AbortMultipartUpload(New AbortMultipartUploadRequest With {.BucketName = m_Bucket, .Key = m_Key, .UploadId = m_UploadId})
        Finally
            ResetWrite()
        End Try
    End Sub

    Private Sub ResetWrite()
        m_UploadId = Nothing
        m_PartBuffer = Nothing
        m_WriteStream = Nothing
        m_PartETags.Clear()
    End Sub

    ''' <summary>A read stream of the object (the access flag is read only).</summary>
    Public Function GetS3FileStream(ByVal Bucket As String, ByVal ObjectName As String, ByVal AccessType As MELRADEXEnums.AccessFlags) As Stream
        Return m_Client.GetObject(New GetObjectRequest With {.BucketName = Bucket, .Key = ObjectName}).ResponseStream
    End Function

    ''' <summary>
    ''' Lists buckets (empty Path) or the objects of "bucket:\relative\search" in batches of
    ''' NumberToReturn, as CloudObjects; errors go to ExceptionData.
    ''' </summary>
    Public Sub EnumerateS3(ByRef Request As BrowseRequest)
        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".EnumerateS3", MELRADEXBase.EnterExitTraceLevels.Normal)
            Dim ObjectList As New List(Of Object)
            If Request.RequestType = BrowseRequest.RequestTypes.CloseEnumeration Then
                m_ListRequest = Nothing
                Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.FinalBatch
                Exit Try
            End If
            If String.IsNullOrEmpty(Request.Path) Then
                For Each b In m_Client.ListBuckets().Buckets
                    ObjectList.Add(New CloudObject With {.ObjType = CloudObject.ObjTypes.AmazonBucket, .Name = b.BucketName, .FullPath = b.BucketName,
                                                         .CreateDate = b.CreationDate.ToUniversalTime, .ModificationDate = b.CreationDate.ToUniversalTime})
                Next
                Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.FinalBatch
            Else
                If m_ListRequest Is Nothing OrElse Request.RequestType = BrowseRequest.RequestTypes.StartSearch Then
                    Dim Colon As Integer = Request.Path.IndexOf(":"c)
                    Dim Bucket As String = If(Colon < 0, Request.Path, Request.Path.Substring(0, Colon))
                    Dim Prefix As String = If(Colon < 0, "", Request.Path.Substring(Colon + 1).TrimStart("\"c).Replace("\", "/"))
                    ' A lone "*" as the last part means all of its folder, as in the Azure listing.
                    If Prefix = "*" OrElse Prefix.EndsWith("/*") Then Prefix = Prefix.Substring(0, Prefix.Length - 1)
                    m_ListRequest = New ListObjectsV2Request With {.BucketName = Bucket, .Prefix = Prefix, .Delimiter = "/",
                                                                   .MaxKeys = If(Request.NumberToReturn > 0, Request.NumberToReturn, 1000)}
                End If
                Dim Resp = m_Client.ListObjectsV2(m_ListRequest)
                For Each p In Resp.CommonPrefixes
                    Dim Name As String = p.TrimEnd("/"c)
                    ObjectList.Add(New CloudObject With {.ObjType = CloudObject.ObjTypes.AmazonFolder, .Name = Name.Substring(Name.LastIndexOf("/"c) + 1),
                                                         .FullPath = $"{m_ListRequest.BucketName}:\{p}".Replace("/", "\"), .CreateDate = DateTime.UtcNow, .ModificationDate = DateTime.UtcNow})
                Next
                For Each o In Resp.S3Objects
                    ObjectList.Add(New CloudObject With {.ObjType = CloudObject.ObjTypes.AmazonFile, .Name = o.Key.Substring(o.Key.LastIndexOf("/"c) + 1),
                                                         .FullPath = $"{o.BucketName}:\{o.Key}".Replace("/", "\"), .ObjLength = o.Size,
                                                         .CreateDate = o.LastModified.ToUniversalTime, .ModificationDate = o.LastModified.ToUniversalTime})
                Next
                ' FileIOItem's listings ask for find data (FindDataMembers) rather than CloudObjects.
                If (Request.Flags And BrowseRequest.BrowseFlags.ReturnFileFindData) <> 0 Then
                    ObjectList = ObjectList.Select(Function(o) CObj(ToFindData(CType(o, CloudObject)))).ToList
                End If
                If Resp.IsTruncated Then
                    m_ListRequest.ContinuationToken = Resp.NextContinuationToken
                Else
                    m_ListRequest = Nothing
                    Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.FinalBatch Or BrowseRequest.BrowseFlags.AtEOF
                End If
            End If
            Request.EnumeratedObjects = ObjectList.ToArray
        Catch ex As Exception
            SPI_AssertNotify(ex)
            Request.ExceptionData = New MELRADEXExceptionData(cSPI, ex)
        Finally
            cSPI.MELRADEXExit(Method)
        End Try
    End Sub

    Private Shared Function ToFindData(Item As CloudObject) As MELRADEXFindDataMember
        Return New MELRADEXFindDataMember With {.FileName = Item.Name, .FileSize = Item.ObjLength,
                                                .dwFileAttributes = If(Item.ObjType = CloudObject.ObjTypes.AmazonFolder, WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY, 0),
                                                .ftCreationTime = Item.CreateDate.ToFileTimeUtc, .ftLastWriteTime = Item.ModificationDate.ToFileTimeUtc,
                                                .ftLastAccessTime = Item.ModificationDate.ToFileTimeUtc}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Client IsNot Nothing Then
            m_Client.Dispose()
            m_Client = Nothing
        End If
    End Sub
End Class
