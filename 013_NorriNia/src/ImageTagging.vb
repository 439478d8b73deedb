' Fills an ImageDataRequest with safe-search ratings and label keywords for one image, using the
' Google Cloud Vision image annotator. The constructor points the Google credential environment
' variable at a JSON key file and creates one client that both public entry points reuse.
' GetImageDataByUri and GetImageDataByPath differ only in how they build the Vision Image. Each
' passes it to QueryForGoogleImageData, which writes results into the request object in place and
' logs a text summary. Every method wraps its work in MELRADEXEnter and MELRADEXExit through cSPI,
' and the constructor assigns cSPI, so it must run first.
Imports Google

Imports Google.Api.Gax.Grpc
Imports Google.Cloud.Vision.V1
Imports System.Text

Imports LandaRia
Imports SPICommonSource

Public Class ImageTagging
    Const ModuleName As String = "ImageTagging"
    ''' <summary>
    ''' Created once in the constructor and shared by every query.
    ''' </summary>
    Dim m_GoogleImagingClient As ImageAnnotatorClient


    Public Sub New(clsMELRADEX As MELRADEXBase,
            Optional ByVal AuthFilePath As String = Nothing)

        ' Assigned before MELRADEXEnter because every tracing call below goes through cSPI.
        cSPI = clsMELRADEX
        Dim hMethod As Integer
        Try
            hMethod = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            cSPI.TraceDLLVersion()

            ' An empty or Nothing path falls back to a key file in the executing assembly's
            ' directory, since Len returns zero for Nothing.
            If Len(AuthFilePath) = 0 Then AuthFilePath = cSPI.MELRADEX_GetDirFromPath(Reflection.Assembly.GetExecutingAssembly.Location, True) & "VisionProject-000000000000.json"   'keep this name in sync with the actual credential JSON file
            ' Set process-wide before Create, which reads default application credentials from
            ' this variable, so the new client uses this file.
            Environment.SetEnvironmentVariable("GOOGLE_APPLICATION_CREDENTIALS", AuthFilePath)
            m_GoogleImagingClient = ImageAnnotatorClient.Create
        Catch ex As Exception
            ' Unlike the query methods, construction failures are attached to the error log and
            ' then rethrown to the caller.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(hMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing on success and a MELRADEXException on failure, so callers must test the
    ''' result rather than catch.
    ''' </summary>
    Public Function GetImageDataByUri(ByVal Request As ImageDataRequest, ByVal ImageUri As String) As MELRADEXException
        Dim hMethod As Integer
        Try
            hMethod = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Processing image from: " & ImageUri, True, True)
            ' The Image only carries the URI, and the Vision service fetches it during the detect
            ' calls.
            Dim Image As Image = Image.FromUri(ImageUri)

            QueryForGoogleImageData(Request, Image)
        Catch ex As Exception
            GetImageDataByUri = New MELRADEXException(cSPI, ex, 0, "Error from GetImageDataByUri. ", MELRADEXBase.EventSeverity.Err, MELRADEXBase.EventCategory.ImageTagging, "")
        Finally
            cSPI.MELRADEXExit(hMethod)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetImageDataByUri, but the bytes are read from a local file, so a missing
    ''' or unreadable file comes back as the returned exception.
    ''' </summary>
    Public Function GetImageDataByPath(ByVal Request As ImageDataRequest, ByVal ImagePath As String) As MELRADEXException
        Dim hMethod As Integer
        Try
            hMethod = cSPI.MELRADEXEnter(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Normal)
            If cSPI.cMELRADEXLog.LogIsActive Then cSPI.cMELRADEXLog.InsertMsg("Processing image from: " & ImagePath, True, True)
            Dim Image As Image = Image.FromFile(ImagePath)

            QueryForGoogleImageData(Request, Image)
        Catch ex As Exception
            GetImageDataByPath = New MELRADEXException(cSPI, ex, 0, "Error from GetImageDataByPath. ", MELRADEXBase.EventSeverity.Err, MELRADEXBase.EventCategory.ImageTagging, "")
        Finally
            cSPI.MELRADEXExit(hMethod)
        End Try
    End Function
    ''' <summary>
    ''' RequestType is a bit set, and each requested feature costs a separate service call.
    ''' </summary>
    Private Sub QueryForGoogleImageData(ByVal Request As ImageDataRequest, ByVal GoogleImage As Image)
        With Request
            Dim strResponse As New StringBuilder(4096)
            If CBool(.RequestType And ImageDataRequest.RequestTypes.SafeSearch) Then
                Dim GoogleResponse As SafeSearchAnnotation
                GoogleResponse = m_GoogleImagingClient.DetectSafeSearch(GoogleImage, Nothing, Nothing)

                ' Each Vision likelihood is copied over through ConvertLikelihood.
                .Adult = ConvertLikelihood(GoogleResponse.Adult)
                .Medical = ConvertLikelihood(GoogleResponse.Medical)
                .Racy = ConvertLikelihood(GoogleResponse.Racy)
                .Spoof = ConvertLikelihood(GoogleResponse.Spoof)
                .Violence = ConvertLikelihood(GoogleResponse.Violence)

                strResponse.AppendFormat("Adult={0}, Medical={1}, Racy={2}, Violence={3}, Spoof={4}",
                    .Adult, .Medical, .Racy, .Violence, .Spoof)
            End If

            If CBool(.RequestType And ImageDataRequest.RequestTypes.Labels) Then
                Dim GoogleResponse As IReadOnlyList(Of EntityAnnotation)
                GoogleResponse = m_GoogleImagingClient.DetectLabels(GoogleImage, Nothing, 0, Nothing)
                If GoogleResponse.Count > 0 Then
                    Dim UniqueKeywords As New HashSet(Of String)

                    ' Separates the label block from a preceding safe-search line, so the summary
                    ' never starts with a blank line.
                    If strResponse.Length > 0 Then strResponse.Append(Environment.NewLine)
                    strResponse.AppendFormat("{0:n0} labels returned", GoogleResponse.Count)
                    For Each GoogleLabel As EntityAnnotation In GoogleResponse
                        strResponse.Append(Environment.NewLine)
                        strResponse.AppendFormat("Description={0}, Score={1:n2}, Topicality={2:n2}, Locale={3}, Mid={4}",
                            GoogleLabel.Description, GoogleLabel.Score, GoogleLabel.Topicality, GoogleLabel.Locale, GoogleLabel.Mid)
                        If Not GoogleLabel.Properties Is Nothing Then
                            If GoogleLabel.Properties.Count > 0 Then
                                For Each GoogleProperty As [Property] In GoogleLabel.Properties
                                    strResponse.Append(Environment.NewLine)
                                    strResponse.AppendFormat("Property Name={0}, Value={1}",
                                        GoogleProperty.Name, GoogleProperty.Value)
                                Next
                            End If
                        End If

                        ' Labels without a description are still logged above but never become
                        ' keywords.
                        If Len(GoogleLabel.Description) = 0 Then Continue For
                        ' Keeps labels whose Topicality is at or above LabelThreshold, and Score
                        ' plays no part. With a threshold of 0.7, a label at 0.7 is kept and one
                        ' at 0.69 is dropped.
                        If Not GoogleLabel.Topicality < .LabelThreshold Then
                            Dim keywordUpper As String = GoogleLabel.Description.ToUpperInvariant
                            ' Case-insensitive dedup: "Dog" followed by "DOG" gives one entry,
                            ' which carries the first label's Mid and Topicality.
                            If Not UniqueKeywords.Contains(keywordUpper) Then
                                UniqueKeywords.Add(keywordUpper)
                                ' Created only when a label first qualifies, so it stays Nothing
                                ' if none do. A list the caller already set is appended to,
                                ' without checking it for duplicates.
                                If .LabelResponses Is Nothing Then .LabelResponses = New List(Of ImageDataRequest.LabelResponse)
                                Dim NewResponse As New ImageDataRequest.LabelResponse
                                With NewResponse
                                    .GoogleId = GoogleLabel.Mid
                                    .KeywordUpper = keywordUpper
                                    .Locale = GoogleLabel.Locale
                                    ' Every stored keyword has a locale, and "en" is used when the
                                    ' service returns none.
                                    If Len(.Locale) = 0 Then .Locale = "en"
                                    .Score = GoogleLabel.Topicality
                                End With
                                .LabelResponses.Add(NewResponse)
                            End If
                        End If
                    Next
                End If
            End If

            ' The summary is built even when logging is off but is only written when the log is
            ' active.
            If cSPI.cMELRADEXLog.LogIsActive Then
                cSPI.cMELRADEXLog.InsertMsg(strResponse.ToString, True, True)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Casts by underlying integer value, so the result is correct only while
    ''' ImageDataRequest.Likelihood numbers its members the same way as the Vision enum.
    ''' </summary>
    Private Function ConvertLikelihood(ByVal GoogleValue As Likelihood) As ImageDataRequest.Likelihood
        Return CType(GoogleValue, ImageDataRequest.Likelihood)
    End Function
End Class
