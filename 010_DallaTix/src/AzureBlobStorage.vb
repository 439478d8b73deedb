Imports Azure
Imports Azure.Storage
Imports Azure.Storage.Blobs
Imports Azure.Storage.Blobs.Models
Imports Azure.Storage.Blobs.Specialized
Imports ZendaTec
Imports SPILicenseLib
Imports LandaRia
Imports ElvaVo
Imports ElvaVo.WinAPIs
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Wraps one BlobServiceClient for one storage account. The browse state in the fields below is
''' shared, so each instance serves one browse at a time. A new StartSearch replaces the listing of
''' any earlier one.
''' </summary>
Public Class AzureBlobStorage

    Const ModuleName As String = "AzureBlobStorage"
    'Microsoft Azure services storage account
    Private m_Profile As AzureStorageAccountProfile = Nothing
    ''The URL and the account security information used to access the client
    Private m_BlobClient As BlobServiceClient = Nothing
    Private m_BlobContainerClient As BlobContainerClient = Nothing
    ''' <summary>
    ''' This is the prefix passed to GetBlobsByHierarchy. It is built from the relative path plus
    ''' the search value, with "/" separators.
    ''' </summary>
    Private m_ListSearchValue As String = ""
    ''' <summary>
    ''' The listing and its enumerator live from StartSearch across every later batch request, until
    ''' CancelSearch clears them.
    ''' </summary>
    Private m_ContentsList As Pageable(Of BlobHierarchyItem)
    Private m_ContentsListEnumerator As IEnumerator(Of BlobHierarchyItem)
    ''Returns a file name given the specified subfolder, using a special format when the ActionPath
    '    ''specifies deep file name values (i.e. AP.Flags & ActionPathFlags.UseFullFileName)
    '    ''
    ''<param name="ActnPath">Defines the BucketName (if specified at AP.RootPath in X\Y format) and the FileName</param>
    ''<param name="Subfolder">The subfolder. When non-empty the trailing "\" must be included.</param>
    ''<returns>The file name to use in either FullFileName or \Subfolder\FileName format.</returns>
    ''<remarks></remarks>
    Shared Function BlobFileName(ByVal ActnPath As ActionPath, ByVal Subfolder As String, ByVal FileName As String) As String

        Try

            If String.IsNullOrEmpty(FileName) Then FileName = ActnPath.FileName

            ' A bucket is taken only when the backslash is not the first character and at least
            ' two characters follow it. For example, "X\abc" gives "abc", but "X\a" gives no
            ' bucket.
            Dim slashInx As Integer = ActnPath.RootPath.IndexOf("\"c)
            Dim Bucket As String = ""
            If slashInx > 0 AndAlso slashInx < Len(ActnPath.RootPath) - 2 Then
                Bucket = ActnPath.RootPath.Substring(slashInx + 1)
            End If
            If (ActnPath.Flags And ActionPath.ActionPathFlags.UseFullFileName) = 0 Then
                ' Subfolder must end in "\" when non-empty. For example, no bucket, Subfolder "a\"
                ' and FileName "f.txt" give "a\f.txt".
                BlobFileName = Bucket & Subfolder & FileName

                '''Try to remove these.
                If BlobFileName.StartsWith("\") Then
                    ' Only one leading backslash is removed.
                    BlobFileName = BlobFileName.Substring(1)
                End If
            Else
                ' For example, Bucket "abc", a ParentFolderId of 7 and FileName "f" give
                ' "abc~~7\f".
                BlobFileName = String.Format("{0}~~{1}\{2}", Bucket, ActnPath.ParentFolderId, FileName)
            End If
            Return BlobFileName

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        End Try

    End Function

#Region "Public Interface"
    ''See also:
    'https://www.codeproject.com/Tips/918281/Reliable-large-uploads-to-Azure-with-progress-repo

    ''Construct an Azure Cloud Storage Account
    '''Connect to the specified Azure storage account via the specifed URL and account key.
    '''<param name="ServerProf">Specifies the account access values.</param>
    '''<remarks></remarks>
    Public Sub New(ByVal Common As MELRADEXBase, ByVal ServerProf As AzureStorageAccountProfile)
        ' This is assigned before the Try so that the Finally block can always call MELRADEXExit.
        cSPI = Common

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            cSPI.TraceDLLVersion()

            m_Profile = ServerProf
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(m_Profile.ToString)

            ' This is a process-wide setting. It applies to every connection endpoint created
            ' afterwards, not only to this client.
            ServicePointManager.DefaultConnectionLimit = 200

            ' CreateClient reads m_Profile, so the profile must be set first.
            CreateClient()

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub

    '''Create a storage container
    '''<param name="ContainerName">Specifies the container to create</param>
    Public Sub CreateContainer(ByVal ContainerName As String)

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".CreateContainer" & " ContainerName=" & ContainerName, MELRADEXBase.EnterExitTraceLevels.Normal)

            '''Container names must be in the following format: ^(([a-z\d]((-(?=[a-z\d]))|([a-z\d])){2,62})|(\$root))$
            Dim RegExPattern As New Regex("^(([a-z\d]((-(?=[a-z\d]))|([a-z\d])){2,62})|(\$root))$")
            ' Names must be 3 to 63 lowercase letters or digits. They must start with a letter or
            ' digit, and every hyphen must be followed by a letter or digit. The literal "$root"
            ' is also allowed. For example, "my-data" passes, but "My-Data" and "a--b" fail.
            If Not RegExPattern.IsMatch(ContainerName) Then
                Throw New ArgumentException("Container name is invalid.", ContainerName)
            End If

            ''Since we are assuming you use container names that follow our naming standards, we only log errors thrown from the above if you want to change this behavior
            m_BlobClient.GetBlobContainerClient(ContainerName).Create()

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub

    '''Delete a container
    '''<param name="ContainerName">Specifies the container to be deleted.</param>
    Public Sub DeleteContainer(ByVal ContainerName As String)

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".DeleteContainer" & " ContainerName=" & ContainerName, MELRADEXBase.EnterExitTraceLevels.Normal)

            ' DeleteIfExists does not raise an error when the container is missing.
            m_BlobClient.GetBlobContainerClient(ContainerName).DeleteIfExists()

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub

    ''Delete the blob specified by ActnPath
    '<param name="ContainerName">Specifies the top level container name.</param>
    '<param name="BlobName">Specifies the subfolder and blob name to delete.</param>
    '<returns>True if deleted, false if not.</returns>
    '<remarks>404 errors will be ignored if BlobName doesn't currently exist.</remarks>
    Public Function DeleteBlob(ByVal ContainerName As String, ByVal BlobName As String) As Boolean
        Dim Method As Integer
        DeleteBlob = False
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".DeleteBlob", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' The name is normalised here so that the log shows the same name that
            ' GetBlobReference uses.
            BlobName = BlobName.Replace("\"c, "/"c)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ContainerName={ContainerName}, BlobName={BlobName}")

            ' DeleteIfExists returns False for a missing blob rather than raising an error. Every
            ' path that does not throw therefore returns True.
            GetBlobReference(ContainerName, BlobName).DeleteIfExists(DeleteSnapshotsOption.IncludeSnapshots)
            DeleteBlob = True

        Catch ex As Exception
            SPI_AssertNotify(ex)

            'Azure.Storage errors appear to embed the HTTP status code in the exception in parentheses with the phrase "(404)" embedded in the message
            If ex.Message.Contains("(404)") Then
                DeleteBlob = True
            Else
                Throw
            End If
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Function

    '''Validate the existance of the blob container
    '''<param name="ContainerName">Specifies the top level container name.</param>
    '''<returns>True if the container is there, False if not there.</returns>
    '''<remarks></remarks>
    Public Function ValidateContainer(ByVal ContainerName As String) As Boolean

        Dim Method As Integer
        ValidateContainer = False
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".ValidateContainer", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' Exists makes a service call. Authentication or network failures propagate instead of
            ' returning False.
            ValidateContainer = m_BlobClient.GetBlobContainerClient(ContainerName).Exists.Value
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"ContainerName={ContainerName}, Exists={ValidateContainer}")

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Function

    ''Enumerate files and folders containing the specified search value in the specified path
    '''<param name="Request">Defines what to enumerate and returns the enumerated folders and files and the search context.</param>
    Public Sub EnumerateAzure(ByRef Request As BrowseRequest)

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".EnumerateAzure", MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString)

            ' An empty Path lists the containers. Otherwise Path has the form
            ' "container:\relative\search".
            If String.IsNullOrEmpty(Request.Path) Then
                EnumerateContainers(Request)
            Else
                EnumerateContainer(Request)
            End If

        Catch ex As Exception
            SPI_AssertNotify(ex)
            ' Errors are reported through Request.ExceptionData and are not thrown to the caller.
            Request.ExceptionData = New MELRADEXExceptionData(cSPI, ex)
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub
#End Region

#Region "Private Methods"

    '''Enumerate containers in the account
    '''<param name="Request">Defines what to enumerate and returns the enumerated folders and files and the search context.</param>
    '''<remarks></remarks>
    Public Sub EnumerateContainers(ByRef Request As BrowseRequest)

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".EnumerateContainers", MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Request.ToString)

            '''Get the specified containers
            'https://docs.microsoft.com/en-us/rest/api/storageservices/List-Containers2?redirectedfrom=MSDN
            Dim ContainerList As Pageable(Of BlobContainerItem) = m_BlobClient.GetBlobContainers()

            Dim ObjectList As New List(Of Object)
            For Each item As BlobContainerItem In ContainerList
                ''Construct a container item...
                ' We can add container metadata with x.Properties.Metadata(key) = value
                '   We can alter container metadata settings with x.SetMetadata(...)

                Dim container As New CloudObject
                With container
                    .ObjType = CloudObject.ObjTypes.AzureContainer
                    ' Containers carry no creation time here, so LastModified stands in for both
                    ' dates.
                    .CreateDate = item.Properties.LastModified.UtcDateTime
                    .ModificationDate = .CreateDate
                    .Name = item.Name
                    .FullPath = .Name
                    .ObjLength = 0
                End With

                ObjectList.Add(container)
            Next

            ''Done. Return list as array.
            Request.EnumeratedObjects = ObjectList.ToArray
            ' The flags are assigned rather than OR'ed, which replaces any flags the caller passed
            ' in.
            Request.Flags = BrowseRequest.BrowseFlags.FinalBatch

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Request.ExceptionData = New MELRADEXExceptionData(cSPI, ex)
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub

    '''Enumerate the contents of a container
    '''<param name="Request">Defines what to enumerate and returns the enumerated folders and files and the search context.</param>
    '''<remarks></remarks>
    Private Sub EnumerateContainer(ByVal Request As BrowseRequest)

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".EnumerateContainer", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' StartSearch builds a new listing and CancelSearch drops it. Any other request type
            ' continues the listing from the last batch. Without an earlier StartSearch the
            ' enumerator is Nothing, and the resulting error lands in ExceptionData.
            Select Case Request.RequestType
                Case BrowseRequest.RequestTypes.StartSearch
                    Dim ContainerName As String = ""
                    Dim RelativePath As String = ""

                    m_ListSearchValue = ""
                    ' For example, "docs:\reports\east\q1" gives container "docs", RelativePath
                    ' "reports\east\" and search value "q1". The resulting prefix is
                    ' "reports/east/q1".
                    Dim ColonInx As Integer = Request.Path.IndexOf(":")
                    If ColonInx = -1 Then
                        ContainerName = Request.Path
                    Else
                        ContainerName = Request.Path.Substring(0, ColonInx)
                        RelativePath = Request.Path.Substring(ColonInx + 1).TrimStart("\"c)

                        Dim RIBSInx As Integer = RelativePath.LastIndexOf("\"c)
                        If RIBSInx = -1 Then
                            m_ListSearchValue = RelativePath
                            RelativePath = ""
                        Else
                            m_ListSearchValue = RelativePath.Substring(RIBSInx + 1)
                            RelativePath = RelativePath.Substring(0, RIBSInx + 1)
                        End If
                    End If

                    ' Only a lone "*" means "match all". Other wildcard characters stay in the
                    ' prefix literally, and the service matches the prefix as a plain string, so
                    ' "q1" also matches "q10".
                    If m_ListSearchValue = "*" Then m_ListSearchValue = ""
                    m_ListSearchValue = (RelativePath & m_ListSearchValue).Replace("\", "/")

                    ' A Path such as ":\x" yields an empty container name.
                    If String.IsNullOrEmpty(ContainerName) Then
                        Request.ExceptionData = New MELRADEXExceptionData(cSPI, New ArgumentException("No container name found in Request.Path"))
                        Exit Sub
                    End If

                    ' This client is kept because later batches use its Name to build FullPath.
                    m_BlobContainerClient = m_BlobClient.GetBlobContainerClient(ContainerName)

                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                        InsertMsg($"GetBlobs for container={ContainerName}, prefix={m_ListSearchValue}")
                    ' The "/" delimiter limits results to direct children, with one prefix item
                    ' per subfolder. BlobTraits.Metadata is required so that the "attributes",
                    ' "moddate" and "createdate" metadata read below are populated.
                    m_ContentsList =
                        m_BlobContainerClient.GetBlobsByHierarchy(BlobTraits.Metadata,
                                                                  BlobStates.None, "/",
                                                                  m_ListSearchValue)
                    ' Pages are fetched lazily as MoveNext advances, so a service call can happen
                    ' inside the loop below.
                    m_ContentsListEnumerator = m_ContentsList.GetEnumerator

                Case BrowseRequest.RequestTypes.CancelSearch
                    m_BlobContainerClient = Nothing
                    m_ContentsListEnumerator = Nothing
                    m_ContentsList = Nothing
                    Exit Sub

            End Select

            Dim ObjectList As New List(Of Object)
            ' The body runs at least once. Skipped items do not count, so the loop ends only when
            ' NumberToReturn items have been added or the listing runs out.
            Do
                ''#########################################################################################################################
                ''Modification history:
                '' The "pages" of the enumeration are so small (about 15 items) that they fall short of the "10 (or some other consideration)
                '' items" that allow the MELRADEXFileDialog to scroll through items until it has filled the displayed list.
                '' It needs to be changed so that the FinalBatch flag is set when there are no more items returned via iteration.
                '' This has been corrected by setting the final batch in the default $Enumerate (not end-of-list $Next)  call;
                '' furthermore it simplifies the logic during the end-of-list call.
                ''#########################################################################################################################
                If Not m_ContentsListEnumerator.MoveNext Then
                    ''#########################################################################################################################
                    ''Modification history:
                    '' Removed the conditional construct [If blobResultSegment.ContinuationToken Is Nothing Then ...],
                    '' when presented with documentation by a member of the Azure team provided as
                    '' evidence that the enumeration will never signal the end-of-list when this token is provided.
                    ''#########################################################################################################################
                    '''This is a final batch or chaperone object for barebones provider call.
                    Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.FinalBatch
                    ' FinalBatch is OR'ed in, so the caller's other flags survive.
                    Exit Do
                End If

                Dim Items As BlobHierarchyItem = m_ContentsListEnumerator.Current()
                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                    InsertMsg(String.Format("BlobItem IsBlob={0}, IsPrefix={1}, Prefix={2}, Name={3}",
                                            Items.IsBlob, Items.IsPrefix, Items.Prefix,
                                            If(Items.Blob Is Nothing, "", Items.Blob.Name)))

                If Items.IsPrefix Then
                    '' The name ends in a delimiter signifies a folder in the Amazon universe. But since Azure does not provide
                    '' folder create dates we simply approximate them with the current time
                    If (Request.Flags And BrowseRequest.BrowseFlags.ReturnFileFindData) = 0 Then
                        Dim Folder As New CloudObject
                        With Folder
                            .ObjType = CloudObject.ObjTypes.AzureFolder
                            ' The service gives no folder dates, so each listing reports the
                            ' current time.
                            .CreateDate = DateTime.UtcNow
                            .ModificationDate = .CreateDate

                            ''Strip off trailing delimiter from last folder level.
                            ' Example: prefix:="cloudfiles/source/testmain/" comes back for one parent file "cloudfiles/source/testmain.txt".

                            Dim TempFullName As String = Items.Prefix.TrimEnd("/"c)
                            ' For example, prefix "a/b/c/" gives the name "c".
                            Dim inx As Integer = TempFullName.LastIndexOf("/")
                            If inx = -1 Then
                                .Name = TempFullName
                            Else
                                .Name = TempFullName.Substring(inx + 1)
                            End If

                            ' The trailing separator of the prefix is kept. For example,
                            ' "docs:\a\b\c\".
                            .FullPath = $"{m_BlobContainerClient.Name}:\{Items.Prefix}".Replace("/", "\")
                            .ObjLength = 0
                        End With

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(Folder.ToString)
                        ObjectList.Add(Folder)
                    Else
                        Dim DirFFD As New MELRADEXFindDataMember
                        With DirFFD
                            Dim TempFullName As String = Items.Prefix.TrimEnd("/"c)
                            Dim inx As Integer = TempFullName.LastIndexOf("/")
                            If inx = -1 Then
                                .FileName = TempFullName
                            Else
                                .FileName = TempFullName.Substring(inx + 1)
                            End If

                            .dwFileAttributes = WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY
                            ' This value is a FILETIME count of 100 ns ticks since 1601 UTC.
                            .ftCreationTime = DateTime.UtcNow.ToFileTimeUtc
                            .ftLastAccessTime = .ftCreationTime
                            .ftLastWriteTime = .ftCreationTime
                            .FileSize = 0
                        End With
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(DirFFD.ToString)

                        ObjectList.Add(DirFFD)
                    End If
                End If

                ' Blob entries are added only when FilesOnly is set. Without that flag, only
                ' folder prefixes are returned.
                If (Request.Flags And BrowseRequest.BrowseFlags.FilesOnly) <> 0 AndAlso Items.IsPrefix = False Then
                    If (Request.Flags And BrowseRequest.BrowseFlags.ReturnFileFindData) = 0 Then
                        '''Add file information
                        Dim NewFile As New CloudObject
                        With NewFile
                            .ObjType = CloudObject.ObjTypes.AzureBlob
                            ' CreatedOn, LastModified and ContentLength are read with .Value. A
                            ' blob lacking one of them raises an error, and the whole batch goes
                            ' to ExceptionData.
                            .CreateDate = Items.Blob.Properties.CreatedOn.Value.UtcDateTime
                            .ModificationDate = Items.Blob.Properties.LastModified.Value.UtcDateTime
                            ' Here Name is the full blob path, while the find-data branch keeps
                            ' only the last segment.
                            .Name = Items.Blob.Name
                            .FullPath = $"{m_BlobContainerClient.Name}:\{Items.Blob.Name}".Replace("/", "\")
                            .ObjLength = Items.Blob.Properties.ContentLength.Value

                            Dim rawattributes As String = ""
                            Dim iAttributes As Integer
                            If Items.Blob.Metadata.TryGetValue("attributes", rawattributes) Then
                                Integer.TryParse(rawattributes, iAttributes)
                            End If

                            Dim ModDate As DateTime
                            ' Metadata dates override the service times. They are parsed with the
                            ' current culture, and a value that fails to parse leaves the service
                            ' time in place.
                            If Items.Blob.Metadata.TryGetValue("moddate", rawattributes) AndAlso
                                DateTime.TryParse(rawattributes, ModDate) Then
                                .ModificationDate = ModDate
                            End If
                            Dim CreateDate As DateTime
                            If Items.Blob.Metadata.TryGetValue("createdate", rawattributes) AndAlso
                                DateTime.TryParse(rawattributes, CreateDate) Then
                                .CreateDate = CreateDate
                            End If
                        End With

                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg(NewFile.ToString)
                        ObjectList.Add(NewFile)

                    Else
                        Dim FileFFD As New MELRADEXFindDataMember
                        With FileFFD
                            ' For example, "a/b/f.txt" gives "f.txt".
                            Dim TempFullName As String = Items.Blob.Name.TrimEnd("/"c)
                            Dim inx As Integer = TempFullName.LastIndexOf("/")
                            If inx = -1 Then
                                .FileName = TempFullName
                            Else
                                .FileName = TempFullName.Substring(inx + 1)
                            End If

                            .ftCreationTime = Items.Blob.Properties.CreatedOn.Value.UtcDateTime.ToFileTimeUtc
                            .ftLastWriteTime = Items.Blob.Properties.LastModified.Value.UtcDateTime.ToFileTimeUtc
                            .ftLastAccessTime = .ftLastWriteTime
                            .FileSize = Items.Blob.Properties.ContentLength.Value

                            Dim rawattributes As String = ""
                            Dim iAttributes As Integer
                            ' FileIOAttributes is set only when the "attributes" metadata parses
                            ' as an integer.
                            If Items.Blob.Metadata.TryGetValue("attributes", rawattributes) AndAlso
                                Integer.TryParse(rawattributes, iAttributes) Then
                                .FileIOAttributes = iAttributes
                            End If
                            Dim moddate As DateTime
                            If Items.Blob.Metadata.TryGetValue("moddate", rawattributes) AndAlso
                                DateTime.TryParse(rawattributes, moddate) Then
                                .ftLastWriteTime = moddate.ToFileTimeUtc
                            End If
                            Dim createdate As DateTime
                            If Items.Blob.Metadata.TryGetValue("createdate", rawattributes) AndAlso
                                DateTime.TryParse(rawattributes, createdate) Then
                                .ftCreationTime = createdate.ToFileTimeUtc
                            End If
                        End With
                        If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                            InsertMsg(FileFFD.ToString)

                        ObjectList.Add(FileFFD)
                    End If
                End If

            Loop While ObjectList.Count < Request.NumberToReturn

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Returning EnumeratedObjects={ObjectList.Count:n0}, Request.Flags={Request.Flags}")
            Request.EnumeratedObjects = ObjectList.ToArray

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Request.ExceptionData = New MELRADEXExceptionData(cSPI, ex)
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Sub

    '''Get azure blob reference
    '''<param name="ContainerName">Specifies the top level container name.</param>
    '''<param name="BlobName">Specifies the subfolder and blob name.</param>
    '''<returns>BlockBlobClient object</returns>
    '''<remarks></remarks>
    Public Function GetBlobReference(ByVal ContainerName As String, ByVal BlobName As String) As BlockBlobClient

        Dim Method As Integer
        GetBlobReference = Nothing
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".GetBlockBlobReference", MELRADEXBase.EnterExitTraceLevels.Normal)
            ' The length check counts characters.
            If String.IsNullOrEmpty(BlobName) OrElse BlobName.Length > 1024 Then
                Throw New ArgumentException("The blob name must be from 1 to 1024 bytes in length.")
            End If

            ''Services stores filenames with forward slashes instead of back slashes, so faking the latter doesn't work out. So convert them prior to relaying to Services.
            BlobName = BlobName.Replace("\"c, "/"c)

            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                InsertMsg($"ContainerName={ContainerName}, BlobName={BlobName}")

            '''Return the specified blob reference.
            '  the blob will not appear in the cloud until the stream is opened and closed for writing
            GetBlobReference = m_BlobClient.GetBlobContainerClient(ContainerName).GetBlockBlobClient(BlobName)

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Function

    ''Get a stream to use for data I/O
    Public Function GetBlobStream(ByVal ContainerName As String, ByVal BlobName As String,
                                  ByVal AccessType As MELRADEXEnums.AccessFlags, ByVal FileSize As Long) As Stream
        GetBlobStream = Nothing
        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & ".GetBlobStream", MELRADEXBase.EnterExitTraceLevels.Normal)

            ' For example, a 10 MB file uses 8,388,608, a 100,000-byte file uses 100,000, and a
            ' 1,000-byte, empty or negative size uses 16,384. CInt cannot overflow here because
            ' FileSize is below 8 MB in this branch.
            Dim buffersize2use As Integer = 4096 * 2048 ' 8MB max might as well be max
            If buffersize2use > FileSize Then
                ''BufferSize has to be less or equal 1<<31

                buffersize2use = CInt(FileSize)
                If buffersize2use < 4096 * 4 Then buffersize2use = 4096 * 4 '16 KB min is appropriate
            End If

            BlobName = BlobName.Replace("\"c, "/"c)

            Dim BlockBlob As BlockBlobClient = GetBlobReference(ContainerName, BlobName)
            Select Case AccessType
                Case MELRADEXEnums.AccessFlags.FileRead, MELRADEXEnums.AccessFlags.GENERIC_READ
                    ' With allowModifications False, the read fails if the blob changes while it
                    ' is being read.
                    Dim BlobOpenReadOptions As New BlobOpenReadOptions(allowModifications:=False) With {
                        .BufferSize = buffersize2use}
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                        InsertMsg($"ContainerName={ContainerName}, BlobName={BlobName}" & Environment.NewLine &
                                  $"FileSize={FileSize:n0}, BufSize={buffersize2use:n0}, DefaultConnectionLimit={ServicePointManager.DefaultConnectionLimit:n0}")

                    GetBlobStream = BlockBlob.OpenRead(BlobOpenReadOptions)

                Case MELRADEXEnums.AccessFlags.FileWrite, MELRADEXEnums.AccessFlags.GENERIC_WRITE
                    Dim BlockBlobOpenWriteOptions As New BlockBlobOpenWriteOptions With {
                        .BufferSize = buffersize2use}
                    ' An existing blob is replaced. The data is committed when the stream is
                    ' disposed.
                    GetBlobStream = BlockBlob.OpenWrite(overwrite:=True, options:=BlockBlobOpenWriteOptions)

                Case Else
                    ' Only a value equal to exactly FileRead/GENERIC_READ or FileWrite/GENERIC_WRITE
                    ' (what FileIOItem's opens pass) is accepted, so combined flags end up here.
                    Throw New ArgumentException("Invalid access flag passed", "AccessType")
            End Select

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try

    End Function

    ''' Determine whether the specified blob exists on Azure
    Public Function BlobExists(ByVal ContainerName As String, ByVal BlobName As String) As Boolean
        Try
            ' GetBlobReference already converts the separators. The replace below affects only the
            ' log text.
            BlobExists = GetBlobReference(ContainerName, BlobName).Exists().Value

            BlobName = BlobName.Replace("\"c, "/"c)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                InsertMsg($"BlobExists={BlobExists}, ContainerName={ContainerName}, BlobName={BlobName}")

        Catch ex As Exception
            SPI_AssertNotify(ex)
            Throw
        End Try
    End Function


    '''<summary>This method is called to instantiate the wrapped BlobServiceClient object that is used to access
    ''' blob containers.</summary>
    Private Sub CreateClient()

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)

            Using New SPILicense(cSPI)
                ''Establish the credentials. Valid for 1+ call
                'Decrypt the IDs
                Dim rawName As String = SPICrypto.Symmetric.TranslateFrom(m_Profile.Reg1, 1)

                Dim credentials As New StorageSharedKeyCredential(rawName, SPICrypto.Symmetric.TranslateFrom(m_Profile.Reg2, 2))

                Dim URL As String = m_Profile.AccessName
                If String.IsNullOrEmpty(URL) Then
                    URL = $"https://{rawName}.blob.core.windows.net"
                End If

                If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg($"Creating client for '{URL}'. ")
                ' An invalid URL raises UriFormatException here, which propagates out of the
                ' constructor.
                m_BlobClient = New BlobServiceClient(New Uri(URL), credentials)
            End Using

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try
    End Sub

    ''<summary>Delete blobs in the specified container and folder.</summary>
    ''<param name="ContainerName">Specifies the top level container name.</param>
    ''<param name="FolderName">Specifies the subfolder to be deleted.</param>
    ''<param name="NeedsRetry">True if the function exited early due to a long duration.</param>
    ''<remarks>Deleting a folder goes through all subfolders and their files (and NOT the folder itself.
    '' They do not actually exist in archive anyway.)  The rest of the structure ceases to exist.</remarks>
    Public Sub DeleteBlobsInFolder(ByVal ContainerName As String, ByVal FolderName As String,
                                   ByRef NeedsRetry As Boolean)
        ' This is reset before the Try, so NeedsRetry is False whenever an error is thrown.
        NeedsRetry = False

        Dim Method As Integer
        Try
            Method = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)

            ''Services stores filenames with forward slashes instead of back slashes, so faking the latter doesn't work out. So convert them prior to relaying to Services.
            FolderName = FolderName.Replace("\"c, "/"c)
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg($"ContainerName={ContainerName}, FolderName={FolderName}")
            End If

            Dim Container As BlobContainerClient = m_BlobClient.GetBlobContainerClient(ContainerName)

            '' Keep track of time so that (5) minutes can be burned off each delete stream.
            ''After the fifth minute, notify caller that the operation did not complete and a retry is prescribed.
            Dim UtcNow As DateTime = DateTime.UtcNow
            ' The budget is checked only after each delete, so a single slow delete can run past
            ' five minutes.
            Dim MaxTime As DateTime = UtcNow.AddMinutes(5)

            ' The listing is flat, so it includes blobs in every nested folder. A FolderName
            ' without a trailing "/" also matches siblings that share the prefix, so "logs"
            ' matches "logs2/x".
            Dim blobItems As Pageable(Of BlobItem) = Container.GetBlobs(prefix:=FolderName)
            For Each blobItem As BlobItem In blobItems
                If cSPI.cMELRADEXLog.LogIsActive Then
                    cSPI.cMELRADEXLog.InsertMsg($"Deleting blob={FolderName}{blobItem.Name}")
                End If

                Dim blob As BlockBlobClient = Container.GetBlockBlobClient(blobItem.Name)
                blob.DeleteIfExists(DeleteSnapshotsOption.IncludeSnapshots)

                ''Hey, don't throw an unhandled exception when this gets called multipe times for one folder and several bunches of deeply nested folders!
                If DateTime.UtcNow >= MaxTime Then
                    If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.
                        InsertMsg($"Exiting due to long duration. ")
                    ' Deleted blobs are gone, so a repeat call resumes with whatever remains under
                    ' the prefix.
                    NeedsRetry = True
                    Exit For
                End If

            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.MELRADEXExit(Method)
        End Try
    End Sub
#End Region

End Class
