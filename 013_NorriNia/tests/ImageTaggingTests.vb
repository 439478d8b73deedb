Imports LandaRia
Imports Xunit

Public Class ImageTaggingTests

    ' Query failures come back as the result, not as an exception: callers test the result.
    <Fact>
    Public Sub FailedQueriesAreReturnedNotThrown()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "NorriNiaTests" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Try
            Dim Credentials As String = IO.Path.Combine(Folder, "credentials.json")
            IO.File.WriteAllText(Credentials, "{}")
            Dim Image As String = IO.Path.Combine(Folder, "image.jpg")
            IO.File.WriteAllBytes(Image, New Byte() {&HFF, &HD8, &HFF})

            Dim Tagging As New NorriNia.ImageTagging(SPICommonSource.cSPI, Credentials)
            Dim Request As New NorriNia.ImageDataRequest With {.RequestType = NorriNia.ImageDataRequest.RequestTypes.Labels}

            Dim Missing As MELRADEXException = Tagging.GetImageDataByPath(Request, IO.Path.Combine(Folder, "none.jpg"))
            Assert.NotNull(Missing)
            Dim Unreached As MELRADEXException = Tagging.GetImageDataByPath(Request, Image)
            Assert.NotNull(Unreached)
            Assert.Null(Request.LabelResponses)
        Finally
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
